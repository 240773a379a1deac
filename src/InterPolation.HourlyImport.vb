' Reads an hourly weather text file into the shared hour-by-day arrays, checks and repairs the
' values, and builds the monthly and annual summaries that later code reads. Import_hourly_values
' finds one of three layouts from the header lines, or passes a daily file to Import_daily_values.
' It fills the arrays and counts hours where Gh is well above Gcs, then uses that count to shift
' the site clock. It then derives Bm, td and rh and publishes the imp_ flags and the *_imp monthly
' copies. Import_hourly_values_dll writes an in-memory table as a layout-1 temporary file and
' sends it down the same path. Read failures end in error "105" and processing failures in "106",
' both after reset_params_import_hour.
Imports Microsoft.VisualBasic.FileIO
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Public Module InterPolation
    ''' <summary>
    ''' -999 marks a missing value everywhere. The anz_imp_ counters act as flags: 0 means the
    ''' column is absent and -1 means it was found, so And, Or and Not on them behave as boolean
    ''' tests.
    ''' </summary>
    Friend Sub Import_hourly_values(importhourname As String)
        Dim cNTo As Short
        Dim line As String
        Dim hk As Short
        Dim m As Short
        Dim n As Short
        Dim tage As Short
        Dim cl As Short
        Dim anzwerte As Short
        Dim anz_imp_gh As Short
        Dim anz_imp_bn As Short
        Dim anz_imp_dh As Short
        Dim anz_imp_ta As Short
        Dim anz_imp_td As Short
        Dim anz_imp_rh As Short
        Dim anz_imp_ff As Short
        Dim anz_imp_dd As Short
        Dim anz_imp_rr As Short
        Dim anz_imp_pp As Short
        Dim anz_imp_il As Short
        Dim anz_imp_ad As Short
        Dim anzwe As Short
        Dim grenze_gh_0 As Short
        Dim gh_max_count As Short
        Dim gh_summe As Single
        Dim ppt_sum As Single
        Dim tmonmax As Single
        Dim tmonmin As Single
        Dim tmin_sum As Single
        Dim tmax_sum As Single
        Dim tmin As Single
        Dim tmax As Single
        Dim tatt As Single
        Dim x1 As Single
        ' Counts of valid hours per month (first index) and quantity (second index): 0 gh, 1 dh, 2
        ' bn, 3 td, 4 ta, 5 rr, 6 ff, 7 dd, 8 pp, 9 il, 10 counts days with an ad value.
        Dim anz_werte(12, 10) As Short
        Dim importformat As Short
        Dim spa(8) As String
        Dim spb(14) As String
        Dim lines(8800) As String
        ' Index of the first data line. It stays 2 for layout 1 and is set to 12 for layout 2 and
        ' 8 for layout 3.
        Dim z As Short = 2
        Dim bexho As Single
        Dim anzta As Short
        ' Whole-hour shift added to layout-1 hours; it becomes nonzero only when the header
        ' contains "lon=".
        Dim importtimezone As Single = 0
        ' Pressure scaling by site altitude: 0 m gives 1, and 1000 m gives (1 - 0.02144)^5.264,
        ' about 0.892.
        Dim bmef As Single = CSng((1 - 6.5 * (altitude / 1000) / 303.15) ^ 5.264)
        ' The published flags and column counters start cleared, so nothing from an earlier import
        ' carries over into this one.
        imp_gh = False
        imp_dh = False
        imp_ta = False
        imp_ff = False
        imp_rr = False
        imp_rd = False
        imp_dh = False
        imp_td = False
        imp_dd = False
        imp_ld = False
        imp_pp = False
        imp_ad = False
        anz_imp_gh = 0
        anz_imp_td = 0
        anz_imp_bn = 0
        anz_imp_dh = 0
        anz_imp_ta = 0
        anz_imp_ff = 0
        anz_imp_rr = 0
        anz_imp_dd = 0
        anz_imp_il = 0
        anz_imp_pp = 0
        anz_imp_rh = 0
        anz_imp_ad = 0
        ' Each hour of the seven main arrays is marked -999, so hours the file does not supply
        ' count as missing below. The row index is the day of month plus tnr(m + 1, sy(m + 1)).
        For m = 0 To 11
            tage = DaysPerMonth(m)
            For dofm = 0 To tage - 1
                dofy = dofm + tnr(m + 1, sy(m + 1))
                For hi = 0 To 23
                    Gh(dofy, hi) = -999
                    dh(dofy, hi) = -999
                    Bm(dofy, hi) = -999
                    ta(dofy, hi) = -999
                    td(dofy, hi) = -999
                    ppt(dofy, hi) = -999
                    ff(dofy, hi) = -999
                Next
            Next
        Next
        Try
            Dim infile As String = Microsoft.VisualBasic.FileIO.FileSystem.ReadAllText(importhourname, System.Text.Encoding.UTF8)
            importformat = 0
            lines = infile.Split(Chr(10))
            line = lines(0)
            ' "mn" in the first line marks layout 1; "mn" together with "daily" marks a daily
            ' file.
            hk = InStr(line, "mn", CompareMethod.Binary)
            Dim dailypara As Short = InStr(line, "daily", CompareMethod.Binary)
            Dim lonpara As Short = InStr(line, "lon=", CompareMethod.Binary)
            Dim zonenpara As Short = InStr(line, "timezone=", CompareMethod.Binary)
            ' A daily file goes to Import_daily_values, and none of the hourly processing below
            ' runs for it.
            If hk > 0 And dailypara > 0 Then
                Import_daily_values(importhourname)
                Return
            End If
            Dim filezone As Single
            ' A time shift applies only when the header has "lon=". Without "timezone=", or with a
            ' zone other than IZZone, hours move by IZZone - 1. With IZZone 2 and "timezone=2"
            ' they do not move.
            If lonpara > 0 Then
                If zonenpara > 0 Then
                    ' zonenpara is the 1-based position of "timezone=", so its '=' is at zonenpara
                    ' + 8 and Right keeps the text after it; Val reads the leading number.
                    filezone = Val(Right(line, line.Length - (zonenpara + 8)))
                    If filezone <> IZZone Then
                        importtimezone = (IZZone - 1)
                    End If
                Else
                    importtimezone = (IZZone - 1)
                End If
            End If
            If hk > 0 Then
                importformat = 1
                z = 2
                line = lines(1)
                spa = line.Split(Chr(9))
                cNTo = spa.Length
                ' A header containing a semicolon is rejected with "105".
                Dim pos As String = InStr(line, ";")
                If pos > 0 Then
                    Throw New Exception("105")
                Else
                    For n = 0 To cNTo - 1
                        Select Case LCase(Left(spa(n), 2))
                            Case "gh"
                                anz_imp_gh = -1
                            Case "ta", "tt"
                                anz_imp_ta = -1
                            Case "bn"
                                anz_imp_bn = -1
                            Case "td"
                                anz_imp_td = -1
                            Case "dh"
                                anz_imp_dh = -1
                            Case "ff"
                                anz_imp_ff = -1
                            Case "rr"
                                anz_imp_rr = -1
                            Case "rh"
                                anz_imp_rh = -1
                            Case "pp"
                                anz_imp_pp = -1
                            Case "ad"
                                anz_imp_ad = -1
                            Case "dd"
                                anz_imp_dd = -1
                        End Select
                    Next
                End If
            End If
            hk = InStr(line, "weather station format", CompareMethod.Binary)
            If hk > 0 Then
                importformat = 2
                line = lines(11)
                z = 12
                spa = line.Split(Chr(9))
                cNTo = spa.Length
                For n = 0 To cNTo - 1
                    Select Case LCase(Left(spa(n), 2))
                        Case "gh"
                            anz_imp_gh = -1
                        Case "ta", "tt"
                            anz_imp_ta = -1
                        Case "rh"
                            anz_imp_td = -1
                        Case "rn"
                            anz_imp_rr = -1
                        Case "ps"
                            anz_imp_pp = -1
                        Case "wd"
                            anz_imp_dd = -1
                        Case "ws"
                            anz_imp_ff = -1
                        Case "il"
                            anz_imp_il = -1
                    End Select
                Next
                anz_imp_bn = 0
                anz_imp_dh = 0
            End If
            hk = InStr(line, "LOCATION")
            If hk > 0 Then
                importformat = 3
                z = 8
                cNTo = 35
                anz_imp_gh = -1
                anz_imp_bn = -1
                anz_imp_dh = -1
                anz_imp_ta = -1
                anz_imp_td = -1
                anz_imp_rh = -1
                anz_imp_rr = 0
                anz_imp_pp = -1
                anz_imp_dd = -1
                anz_imp_ff = -1
                anz_imp_il = 0
            End If
            ' A file matching none of the three layouts is rejected with "105".
            If importformat = 0 Then
                Throw New Exception("105")
            End If
            ' These count hours where Gh exceeds Gcs by 30 percent and by more than 100, split
            ' into before noon and after noon. Their total decides whether the clock check runs.
            grenze_gh_0 = 0
            gh_max_count = 0
            anzwerte = 1
            For cl = z To lines.Length - 1
                line = lines(cl)
                ' Blank lines are skipped, so a trailing line feed or empty lines do not produce
                ' rows.
                If String.IsNullOrWhiteSpace(line) Then Continue For
                If importformat = 1 Then
                    spb = line.Split(Chr(9))
                    For n = 0 To cNTo - 1
                        ' The first pass over the columns only fixes the date and hour. The m
                        ' column must come before dm because dm uses the current m.
                        Select Case LCase(Left(spa(n), 2))
                            Case "m"
                                m = CShort(Val(spb(n))) - 1
                            Case "dy"
                                dofy = CShort(Val(spb(n))) - 1
                            Case "dm"
                                dofm = CShort(Val(spb(n))) - 1
                                dofy = dofm + tnr(m + 1, sy(m + 1))
                            Case "h"
                                ' The hour on the first data row sets the numbering. If it is 0,
                                ' hours are used as they stand; otherwise that first value is
                                ' subtracted, so a file counting 1 to 24 maps to 0 to 23.
                                If cl = z Then
                                    anzwerte = Val(spb(n))
                                End If
                                If anzwerte = 0 Then
                                    hi = CShort(Val(spb(n)))
                                Else
                                    hi = CShort(Val(spb(n))) - anzwerte
                                End If
                                ' The shift is rounded away from zero, so 0.5 becomes 1 and -1.5
                                ' becomes -2.
                                If importtimezone < -0.1 Or importtimezone > 0.1 Then
                                    hi = CShort(hi + Round(importtimezone, MidpointRounding.AwayFromZero))
                                End If
                                ' Hours pushed past the day wrap into the next or previous day: 24
                                ' becomes hour 0 of the next day, and -1 becomes hour 23 of the
                                ' day before.
                                If hi < 0 Then
                                    hi = CShort(hi + 24)
                                    dofy = CShort(dofy - 1)
                                ElseIf hi > 23 Then
                                    hi = CShort(hi - 24)
                                    dofy = CShort(dofy + 1)
                                End If
                                ' Days pushed past either end of the year wrap by tnr(13, sy(13)),
                                ' so day -1 becomes tnr(13, sy(13)) - 1.
                                If dofy < 0 Then
                                    dofy = dofy + tnr(13, sy(13))
                                ElseIf dofy > tnr(13, sy(13)) Then
                                    dofy = dofy - tnr(13, sy(13))
                                End If
                        End Select
                    Next
                    ' Rows whose day or hour still falls outside 0 to 365 and 0 to 23 are dropped.
                    ' The second pass then stores each known column.
                    If (dofy >= 0) And (dofy <= 365) And (hi >= 0) And (hi <= 23) Then
                        For n = 0 To cNTo - 1
                            Select Case LCase(Left(spa(n), 2))
                                Case "gh"
                                    Gh(dofy, hi) = Val(spb(n))
                                    ' Readings between -10 and 0 are treated as 0, while -999 and
                                    ' other large negatives stay as missing. For example, -3
                                    ' becomes 0.
                                    If (Gh(dofy, hi) < 0 And Gh(dofy, hi) > -10) Then
                                        Gh(dofy, hi) = 0
                                    End If
                                Case "ta", "tt"
                                    ' An empty field must become -999, because Val("") returns 0,
                                    ' which would read as a real value.
                                    If spb(n) <> "" Then
                                        ta(dofy, hi) = Val(spb(n))
                                    Else
                                        ta(dofy, hi) = -999
                                    End If
                                Case "dh"
                                    dh(dofy, hi) = Val(spb(n))
                                    If dh(dofy, hi) < 0 And dh(dofy, hi) > -10 Then dh(dofy, hi) = 0
                                Case "bn"
                                    Bm(dofy, hi) = Val(spb(n))
                                    If Bm(dofy, hi) < 0 And Bm(dofy, hi) > -10 Then Bm(dofy, hi) = 0
                                Case "td"
                                    td(dofy, hi) = Val(spb(n))
                                Case "rh"
                                    rh(dofy, hi) = Val(spb(n))
                                Case "rr"
                                    ppt(dofy, hi) = Val(spb(n))
                                Case "ff"
                                    ff(dofy, hi) = Val(spb(n))
                                Case "pp"
                                    prs(dofy, hi) = CSng(Val(spb(n))) * bmef
                                Case "ad"
                                    ' ad is a daily value, so each hour overwrites it and the last
                                    ' row of the day wins.
                                    aot_daily(dofy) = Val(spb(n))
                                Case "dd"
                                    dd(dofy, hi) = Val(spb(n))
                            End Select
                        Next
                    End If
                ElseIf importformat = 2 Then
                    ' Layout 2 works in a single pass: a value is stored as soon as its column is
                    ' met, using the day and hour set by earlier columns, so date columns must
                    ' come first. No time shift or range check applies.
                    spb = line.Split(Chr(9))
                    For n = 0 To cNTo - 1
                        Select Case LCase(Left(spa(n), 2))
                            Case "m"
                                m = CShort(Val(spb(n))) - 1
                            Case "dy"
                                dofy = CShort(Val(spb(n))) - 1
                            Case "dm"
                                dofm = CShort(Val(spb(n))) - 1
                                dofy = dofm + tnr(m + 1, sy(m + 1))
                            Case "h"
                                If cl = z Then
                                    anzwerte = Val(spb(n))
                                End If
                                ' If the first hour is 0, hours are used as read; otherwise 1 is
                                ' always subtracted, whatever the first value was.
                                If anzwerte = 0 Then
                                    hi = CShort(Val(spb(n)))
                                Else
                                    hi = CShort(Val(spb(n))) - 1
                                End If
                            Case "gh"
                                Gh(dofy, hi) = Val(spb(n))
                                If (Gh(dofy, hi) < 0 And Gh(dofy, hi) > -10) Then
                                    Gh(dofy, hi) = 0
                                End If
                            Case "ta", "tt"
                                ta(dofy, hi) = Val(spb(n))
                            Case "rh"
                                rh(dofy, hi) = Val(spb(n))
                            Case "rn"
                                ppt(dofy, hi) = Val(spb(n))
                            Case "ps"
                                prs(dofy, hi) = CSng(Val(spb(n))) * bmef
                            Case "wd"
                                dd(dofy, hi) = Val(spb(n))
                            Case "ws"
                                ff(dofy, hi) = Val(spb(n))
                            Case "il"
                                ird(dofy, hi) = Val(spb(n))
                        End Select
                    Next
                ElseIf importformat = 3 Then
                    ' Fixed comma-separated fields: 1 month, 2 day, 3 hour from 1, 6 ta, 8 rh, 9
                    ' pressure, 13 Gh, 14 Bm, 15 dh, 20 dd, 21 ff.
                    spb = line.Split(Chr(44))
                    m = CShort(Val(spb(1))) - 1
                    dofm = CShort(Val(spb(2))) - 1
                    hi = CShort(Val(spb(3))) - 1
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    ta(dofy, hi) = Val(spb(6))
                    rh(dofy, hi) = Val(spb(8))
                    Gh(dofy, hi) = Val(spb(13))
                    Bm(dofy, hi) = Val(spb(14))
                    dh(dofy, hi) = Val(spb(15))
                    ' This pressure is scaled by the altitude factor and also by 0.01.
                    prs(dofy, hi) = (CSng(Val(spb(9))) * bmef) * 0.01
                    dd(dofy, hi) = Val(spb(20))
                    ff(dofy, hi) = Val(spb(21))
                    If Gh(dofy, hi) < 0 And Gh(dofy, hi) > -10 Then Gh(dofy, hi) = 0
                    If dh(dofy, hi) < 0 And dh(dofy, hi) > -10 Then dh(dofy, hi) = 0
                    If Bm(dofy, hi) < 0 And Bm(dofy, hi) > -10 Then Bm(dofy, hi) = 0

                End If
                ' Example: Gcs 400 and Gh 600 at hour 9 gives 600 > 520 and 600 - 400 = 200 > 100,
                ' so grenze_gh_0 rises by one.
                If (dofy >= 0) And (dofy <= 365) And (hi >= 0) And (hi <= 23) Then
                    If Gh(dofy, hi) <> -999 Then
                        If Gh(dofy, hi) > Gcs(dofy, hi) * 1.3 And Gh(dofy, hi) - Gcs(dofy, hi) > 100 And hi < 12 Then
                            grenze_gh_0 += 1
                        End If
                        If Gh(dofy, hi) > Gcs(dofy, hi) * 1.3 And Gh(dofy, hi) - Gcs(dofy, hi) > 100 And hi >= 12 Then
                            gh_max_count += 1
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any failure while reading, such as a missing file, a short line or an index out of
            ' range, resets the import state and is reported as "105".
            Call reset_params_import_hour()
            Throw New Exception("105")
        End Try

        Try
            ' The summer time window is set before the clock check, which reads it.
            set_summertime_begin_end()
            '****************************************
            'Daten für Monatswerte sammeln 
            If grenze_gh_0 + gh_max_count > 50 Then
                check_timedifference()
                If import_time_diff > -999 Then
                    Dim diff_val As Single
                    ' The measured offset is rounded to a quarter hour: 0.8 gives Round(3.2) = 3,
                    ' which is 0.75; 0.9 gives Round(3.6) = 4, which is 1.0.
                    diff_val = CSng((1 / 4) * Round(import_time_diff * 4, 0))


                    ' IZRM holds minutes and IZRS the same value in hours. If a shift was already
                    ' applied and the offset is at least 0.75 and within 0.1 of a quarter hour,
                    ' one hour is moved into IZZone. For example, 1.05 rounds to 1.0, the minutes
                    ' stay unchanged and IZZone rises by one.
                    If Abs(importtimezone) > 0 And Abs(import_time_diff) >= 0.75 Then
                        If Abs(diff_val - import_time_diff) < 0.1 Then
                            diff_val -= 1
                            IZRM = CShort(IZRM + (-(diff_val * 60)))
                            IZRS = CSng(IZRM / 60)
                            IZZone += 1
                        Else
                            IZRM = CShort(IZRM + (-(diff_val * 60)))
                            IZRS = CSng(IZRM / 60)
                        End If
                    Else
                        IZRM = CShort(IZRM + (-(diff_val * 60)))
                        IZRS = CSng(IZRM / 60)
                    End If


                    ' North of the equator the summer offset should exceed the winter offset by
                    ' about an hour (0.6 to 1.4); in the south it is the reverse.
                    ' correct_summertime gets the present columns. The check then reruns, and any
                    ' winter offset left above 0.1 is applied in quarter hours.
                    If latitude > 0 Then
                        If import_time_diff_summer - import_time_diff_winter > 0.6 And import_time_diff_summer - import_time_diff_winter < 1.4 Then

                            correct_summertime(anz_imp_gh <> 0, anz_imp_dh <> 0, anz_imp_ta <> 0, anz_imp_td <> 0, anz_imp_ff <> 0, anz_imp_rr <> 0, anz_imp_pp <> 0, anz_imp_il <> 0)

                            check_timedifference()
                            If Abs(import_time_diff_winter) > 0.1 Then
                                diff_val = CSng((1 / 4) * Round(import_time_diff_winter * 4, 0))

                                IZRM = CShort(IZRM + (-(diff_val * 60)))
                                IZRS = CSng(IZRM / 60)

                            End If
                        End If
                    Else
                        If import_time_diff_winter - import_time_diff_summer > 0.6 And import_time_diff_winter - import_time_diff_summer < 1.4 Then
                            correct_summertime(anz_imp_gh <> 0, anz_imp_dh <> 0, anz_imp_ta <> 0, anz_imp_td <> 0, anz_imp_ff <> 0, anz_imp_rr <> 0, anz_imp_pp <> 0, anz_imp_il <> 0)

                            check_timedifference()
                            If Abs(import_time_diff_winter) > 0.1 Then
                                diff_val = CSng((1 / 4) * Round(import_time_diff_winter * 4, 0))

                                IZRM = CShort(IZRM + (-(diff_val * 60)))
                                IZRS = CSng(IZRM / 60)

                            End If
                        End If
                    End If

                End If
                ' Runs only when the clock check ran. clearsky_model 1 selects GHmaxHideSolis; any
                ' other value selects GHmaxHideEsra.
                SetMeteo()
                If clearsky_model = 1 Then
                    GHmaxHideSolis()
                Else
                    GHmaxHideEsra()

                End If


            End If

            ' Slot 12 gathers the sum of the monthly means and becomes -999 for good once any
            ' month lacks data. The counters restart so that they are counted again below, after
            ' the clock corrections.
            ghi(12) = 0
            dhi(12) = 0
            bni(12) = 0
            tdi(12) = 0
            tti(12) = 0
            grenze_gh_0 = 0
            gh_max_count = 0
            ffi(12) = 0
            rri(12) = 0
            rdi(12) = 0
            ddi(12) = 0
            ffei(12) = 0
            ffni(12) = 0
            irdmon(12) = 0
            ppi(12) = 0
            For m = 0 To 11
                tage = DaysPerMonth(m)
                anz_werte(m, 0) = 0
                ghi(m) = 0
                For dofm = 0 To tage - 1
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    anzwe = 0
                    gh_summe = 0
                    ' Declination is called per day and Sonnenwinkel per hour. The hs and sinhs
                    ' read below are the values these calls leave.
                    Declination(dofy)
                    For hi = 0 To 23
                        Sonnenwinkel(hi, True)
                        ' With Gh, Bm and dh all present and positive, Bm is capped at Beam_max2
                        ' and dh is recomputed so the three stay consistent. For example, Gh 500,
                        ' a capped Bm of 600 and sinhs 0.5 give dh 200.
                        If anz_imp_bn And anz_imp_gh And anz_imp_dh Then
                            If Gh(dofy, hi) > 0 And Bm(dofy, hi) > 0 And dh(dofy, hi) > 0 Then
                                bexho = Beam_max2(Gh(dofy, hi), sinhs, Gcs(dofy, hi), gdif(dofy, hi))
                                If Bm(dofy, hi) > bexho Then
                                    Bm(dofy, hi) = bexho

                                End If
                                dh(dofy, hi) = Gh(dofy, hi) - Bm(dofy, hi) * sinhs

                            End If
                        End If
                        ' Hours are counted before Gh is capped at 1.3 times Gcs, then at 0.9 × I0
                        ' × sinhs. With Gcs 700 the first cap is 910; I0 1360 and sinhs 0.6 then
                        ' lower it to 734.4.
                        If Gh(dofy, hi) > Gcs(dofy, hi) * 1.3 Then
                            If Gh(dofy, hi) > Gcs(dofy, hi) * 1.3 And Gh(dofy, hi) - Gcs(dofy, hi) > 100 And hi < 12 Then
                                grenze_gh_0 += 1
                            End If
                            If Gh(dofy, hi) > Gcs(dofy, hi) * 1.3 And Gh(dofy, hi) - Gcs(dofy, hi) > 100 And hi >= 12 Then
                                gh_max_count += 1
                            End If
                            Gh(dofy, hi) = Gcs(dofy, hi) * 1.3
                            If Gh(dofy, hi) > 0 And sinhs > 0 And Gh(dofy, hi) > (I0(dofy) * sinhs) * 0.9 Then
                                Gh(dofy, hi) = (I0(dofy) * sinhs) * 0.9
                            End If
                        End If
                        ' 0.0873 rad is 5 degrees. A missing value with the sun more than 5
                        ' degrees below the horizon becomes 0.
                        If (hs < -0.0873) And (Gh(dofy, hi) = -999) Then Gh(dofy, hi) = 0
                        ' A missing hour with the sun 0 to 5 degrees high is filled by scaling Gcs
                        ' with a neighbour's Gh/Gcs ratio. Later tests overwrite earlier ones, so
                        ' a valid previous hour wins. For example, previous Gh 100 over Gcs 200
                        ' with this hour's Gcs 50 gives 25.
                        If (hs > 0) And (hs < 0.0873) And (Gh(dofy, hi) = -999) Then
                            If hi > 0 And hi < 23 Then
                                If Gh(dofy, hi + 1) > 0 And Gh(dofy, hi - 1) > 0 And Gcs(dofy, hi + 1) > 0 And Gcs(dofy, hi - 1) > 0 Then Gh(dofy, hi) = (Gcs(dofy, hi) * 0.5) * (Gh(dofy, hi - 1) / Gcs(dofy, hi - 1) + Gh(dofy, hi + 1) / Gcs(dofy, hi + 1))
                                If (Gh(dofy, hi + 1) > 0) And (Gcs(dofy, hi + 1)) Then Gh(dofy, hi) = Gcs(dofy, hi) * (Gh(dofy, hi + 1) / Gcs(dofy, hi + 1))
                                If (Gh(dofy, hi - 1) > 0) And (Gcs(dofy, hi - 1) > 0) Then Gh(dofy, hi) = Gcs(dofy, hi) * (Gh(dofy, hi - 1) / Gcs(dofy, hi - 1))
                            End If
                        End If
                        ' Values above -5 count as valid for both the monthly and daily sums.
                        If Gh(dofy, hi) > -5 Then
                            ghi(m) += Gh(dofy, hi)
                            anz_werte(m, 0) += 1
                            gh_summe += Gh(dofy, hi)
                            anzwe += 1
                        End If
                    Next
                    ' A daily mean needs more than 18 valid hours; otherwise the day is -999.
                    If anzwe > 18 Then
                        ghdm(dofy) = CSng(gh_summe / anzwe)
                    Else
                        ghdm(dofy) = -999
                    End If
                    ' ktdy is the daily mean over ghexdy: 200 over 400 gives 0.5. With 13 to 18
                    ' valid hours the partial mean is used instead. With 12 or fewer valid hours,
                    ' ktdy keeps its earlier value.
                    If ghexdy(dofy) > 0 Then
                        If (ghdm(dofy) > 0) Then
                            ktdy(dofy) = ghdm(dofy) / ghexdy(dofy)
                        Else
                            If anzwe > 12 Then
                                ktdy(dofy) = CSng(gh_summe / anzwe / ghexdy(dofy))
                            End If
                        End If
                    Else
                        ktdy(dofy) = 0
                    End If
                Next
                ' A month is kept only with more than 16 valid hours per day on average, so a
                ' 30-day month needs more than 480.
                If anz_werte(m, 0) > tage * 16 Then
                    ghi(m) /= anz_werte(m, 0)
                    If ghi(12) <> -999 Then ghi(12) += ghi(m)
                Else
                    ghi(m) = -999
                    ghi(12) = -999

                End If
                ' Missing dh at night becomes 0 and dh is capped at 1.2 times Gcs. Without an
                ' imported bn, Bm is derived as (Gh - dh) / sinhs: Gh 600, dh 200 and sinhs 0.5
                ' give 800.
                If anz_imp_dh <> 0 Then
                    anz_werte(m, 1) = 0
                    dhi(m) = 0
                    For dofm = 0 To tage - 1
                        dofy = dofm + tnr(m + 1, sy(m + 1))
                        Declination(dofy)
                        For hi = 0 To 23
                            Sonnenwinkel(hi, True)
                            If (hs < -0.0873) And (dh(dofy, hi) = -999) Then dh(dofy, hi) = 0
                            If dh(dofy, hi) > Gcs(dofy, hi) * 1.2 Then dh(dofy, hi) = Gcs(dofy, hi) * 1.2
                            If dh(dofy, hi) > -5 Then
                                dhi(m) += dh(dofy, hi)
                                anz_werte(m, 1) += 1
                            End If
                            If Not anz_imp_bn Then
                                If hs > 0 Then
                                    Bm(dofy, hi) = (Gh(dofy, hi) - dh(dofy, hi)) / sinhs
                                Else
                                    Bm(dofy, hi) = 0
                                End If
                            End If
                        Next
                    Next
                    ' Only DhMonth keeps the monthly dh mean; dhi(m) and dhi(12) end as -999, and
                    ' dhi_imp is filled from DhMonth below.
                    If anz_werte(m, 1) > tage * 16 Then
                        dhi(m) /= anz_werte(m, 1)
                        If dhi(12) <> -999 Then dhi(12) += dhi(m)
                        DhMonth(m) = dhi(m)
                    Else
                        dhi(m) = -999
                        dhi(12) = -999
                        DhMonth(m) = -999
                        DhMonth(12) = -999
                    End If
                    dhi(m) = -999
                    dhi(12) = -999
                End If
                ' Missing Bm at night becomes 0. With the sun up, Bm is capped at 1.3 × (Gcs -
                ' gdif) / sinhs: Gcs 800, gdif 100 and sinhs 0.7 give 1300. With the sun down, Bm
                ' is held at or below 0.
                If anz_imp_bn <> 0 Then
                    anz_werte(m, 2) = 0
                    bni(m) = 0
                    For dofm = 0 To tage - 1
                        dofy = dofm + tnr(m + 1, sy(m + 1))
                        Declination(dofy)
                        For hi = 0 To 23
                            Sonnenwinkel(hi, True)
                            If (hs < -0.0873) And (Bm(dofy, hi) = -999) Then
                                Bm(dofy, hi) = 0
                            End If
                            If sinhs > 0 Then
                                If Bm(dofy, hi) > ((Gcs(dofy, hi) - gdif(dofy, hi)) / sinhs) * 1.3 Then
                                    Bm(dofy, hi) = ((Gcs(dofy, hi) - gdif(dofy, hi)) / sinhs) * 1.3
                                End If
                            Else
                                If Bm(dofy, hi) > 0 Then Bm(dofy, hi) = 0
                            End If
                            If Bm(dofy, hi) > -5 Then
                                bni(m) += Bm(dofy, hi)
                                anz_werte(m, 2) += 1
                            End If
                        Next
                    Next
                    If anz_werte(m, 2) > tage * 16 Then
                        bni(m) /= anz_werte(m, 2)
                        If bni(12) <> -999 Then bni(12) += bni(m)
                    Else
                        bni(m) = -999
                        bni(12) = -999
                    End If
                Else
                    bni(m) = -999
                    bni(12) = -999
                End If
                ' Any non-radiation column starts hourly sums for every such quantity; each sum is
                ' used only if its own flag is set.
                If anz_imp_td Or anz_imp_ta Or anz_imp_rr Or anz_imp_ff Or anz_imp_dd Or anz_imp_rh Or anz_imp_ad Then
                    anz_werte(m, 3) = 0
                    tdi(m) = 0
                    anz_werte(m, 4) = 0
                    tti(m) = 0
                    anz_werte(m, 5) = 0
                    rri(m) = 0
                    rdi(m) = 0
                    anz_werte(m, 6) = 0
                    ffi(m) = 0
                    anz_werte(m, 7) = 0
                    ddi(m) = 0
                    ffei(m) = 0
                    ffni(m) = 0
                    anz_werte(m, 8) = 0
                    ppi(m) = 0
                    anz_werte(m, 9) = 0
                    irdmon(m) = 0
                    anz_werte(m, 10) = 0
                    aotdbi(m) = 0
                    For dofm = 0 To tage - 1
                        dofy = dofm + tnr(m + 1, sy(m + 1))
                        ppt_sum = 0
                        For hi = 0 To 23
                            ' When rh is present, td is computed from ta and rh and the td flag is
                            ' raised, so td gets means and the imp_td flag below.
                            If anz_imp_rh Then
                                td(dofy, hi) = TdfRH(ta(dofy, hi), rh(dofy, hi))
                                If (td(dofy, hi) > -100) Then
                                    tdi(m) += td(dofy, hi)
                                    anz_werte(m, 3) += 1
                                End If
                                anz_imp_td = -1
                            ElseIf anz_imp_td Then
                                If importformat = 1 Then
                                    rh(dofy, hi) = rhcalc(td(dofy, hi), ta(dofy, hi))
                                Else
                                    td(dofy, hi) = TdfRH(ta(dofy, hi), rh(dofy, hi))
                                End If

                                If (td(dofy, hi) > -100) Then
                                    tdi(m) += td(dofy, hi)
                                    anz_werte(m, 3) += 1
                                End If

                            End If
                            If anz_imp_ta Then
                                If ta(dofy, hi) > -100 Then
                                    tti(m) += ta(dofy, hi)
                                    anz_werte(m, 4) += 1
                                End If
                            End If
                            If anz_imp_rr Then
                                If (ppt(dofy, hi) > -100) Then
                                    rri(m) += ppt(dofy, hi)
                                    anz_werte(m, 5) += 1
                                End If

                                ' ppt_sum is the daily total; a day totalling 1 or more counts as
                                ' a rain day.
                                ppt_sum += ppt(dofy, hi)
                            End If
                            If anz_imp_ff Then
                                If ff(dofy, hi) > -100 Then
                                    ffi(m) += ff(dofy, hi)
                                    anz_werte(m, 6) += 1
                                End If
                            End If
                            If anz_imp_dd Then
                                ' Wind is split into east and north parts (DGTORD is pi/180)
                                ' so that directions average as vectors. Example: ff 5 at dd 90
                                ' gives FFE 5 and FFN 0.
                                FFE(dofy, hi) = ff(dofy, hi) * Sin(dd(dofy, hi) * DGTORD)
                                FFN(dofy, hi) = ff(dofy, hi) * Cos(dd(dofy, hi) * DGTORD)

                                ffei(m) += FFE(dofy, hi)
                                ffni(m) += FFN(dofy, hi)
                                anz_werte(m, 7) += 1

                            End If
                            If anz_imp_pp Then
                                If prs(dofy, hi) > -100 Then
                                    ppi(m) += prs(dofy, hi)
                                    anz_werte(m, 8) += 1
                                End If
                            End If
                            If anz_imp_il Then
                                If ird(dofy, hi) > -100 Then
                                    irdmon(m) += ird(dofy, hi)
                                    anz_werte(m, 9) += 1
                                End If
                            End If

                        Next
                        If anz_imp_rr Then
                            If ppt_sum >= 1 Then rdi(m) += 1

                        End If
                        ' ad is counted once per day, and only values of 0 or more count.
                        If anz_imp_ad Then
                            If aot_daily(dofy) >= 0 Then
                                aotdbi(m) += aot_daily(dofy)
                                anz_werte(m, 10) += 1

                            End If
                        End If
                    Next
                End If
                If anz_imp_td Then
                    If anz_werte(m, 3) > tage * 16 Then
                        tdi(m) /= anz_werte(m, 3)
                        If tdi(12) <> -999 Then tdi(12) += tdi(m)
                    Else
                        tdi(m) = -999
                        tdi(12) = -999
                    End If
                Else
                    tdi(m) = -999
                    tdi(12) = -999
                End If

                If anz_imp_ta Then
                    If anz_werte(m, 4) > tage * 16 Then
                        tti(m) /= anz_werte(m, 4)
                        If tti(12) <> -999 Then tti(12) += tti(m)
                    Else
                        tti(m) = -999
                        tti(12) = -999
                    End If
                Else
                    tti(m) = -999
                    tti(12) = -999
                End If
                If anz_imp_rr Then
                    If anz_werte(m, 5) > tage * 16 Then
                        ' Dividing by 1 leaves precipitation as a monthly total and rdi as a count
                        ' of rain days. Their slot 12 is not divided by 12 later, so it stays an
                        ' annual sum.
                        rri(m) /= 1
                        rdi(m) /= 1
                        If rri(12) <> -999 Then rri(12) += rri(m)
                        If rdi(12) <> -999 Then rdi(12) += rdi(m)
                    Else
                        rri(m) = -999
                        rri(12) = -999
                        rdi(m) = -999
                        rdi(12) = -999
                    End If
                Else
                    rri(m) = -999
                    rri(12) = -999
                    rdi(m) = -999
                    rdi(12) = -999
                End If
                If anz_imp_ff Then
                    If anz_werte(m, 6) > tage * 16 Then
                        ffi(m) /= anz_werte(m, 6)
                        If ffi(12) <> -999 Then ffi(12) += ffi(m)
                    Else
                        ffi(m) = -999
                        ffi(12) = -999
                    End If
                Else
                    ffi(m) = -999
                    ffi(12) = -999
                End If
                If anz_imp_dd Then
                    If anz_werte(m, 7) > tage * 16 Then
                        ffei(m) /= anz_werte(m, 7)
                        If ffei(12) <> -999 Then ffei(12) += ffei(m)
                        ffni(m) /= anz_werte(m, 7)
                        If ffni(12) <> -999 Then ffni(12) += ffni(m)
                        ' Example: mean components FFE 1 and FFN 1 give 90 - 45 = 45 degrees.
                        If ffei(m) > 0 Then
                            ' Mean direction comes from the mean components, RDTODG being
                            ' 180/pi. FFE and FFN both 1 give 45; FFE -1 with FFN 0 gives 270.
                            ' Both zero leave ddi(m) as set above.
                            ddi(m) = CShort(90 - RDTODG * Atan(ffni(m) / ffei(m)))
                        ElseIf ffei(m) < 0 Then
                            ddi(m) = CShort(270 - RDTODG * Atan(ffni(m) / ffei(m)))
                        Else
                            If ffni(m) > 0 Then
                                ddi(m) = 360
                            ElseIf ffni(m) < 0 Then
                                ddi(m) = 180
                            End If
                        End If

                    Else
                        ffei(m) = -999
                        ffei(12) = -999
                        ffni(m) = -999
                        ffni(12) = -999
                    End If
                End If
                If anz_imp_pp Then
                    If anz_werte(m, 8) > tage * 16 Then
                        ppi(m) /= anz_werte(m, 8)
                        If ppi(12) <> -999 Then ppi(12) += ppi(m)
                    Else
                        ppi(m) = -999
                        ppi(12) = -999
                    End If
                Else
                    ppi(m) = -999
                    ppi(12) = -999
                End If
                If anz_imp_il Then
                    If anz_werte(m, 9) > tage * 16 Then
                        irdmon(m) /= anz_werte(m, 9)
                        If irdmon(12) <> -999 Then irdmon(12) += irdmon(m)
                    Else
                        irdmon(m) = -999
                        irdmon(12) = -999
                    End If
                Else
                    irdmon(m) = -999
                    irdmon(12) = -999
                End If
                If anz_imp_ad Then
                    ' ad counts days, not hours, so the threshold is more than 16 days rather than
                    ' 16 per day.
                    If anz_werte(m, 10) > 16 Then
                        aotdbi(m) /= anz_werte(m, 10)
                        If aotdbi(12) <> -999 Then aotdbi(12) += aotdbi(m)
                    Else
                        aotdbi(m) = -999
                        aotdbi(12) = -999
                    End If
                Else
                    aotdbi(m) = -999
                    aotdbi(12) = -999
                End If
            Next
            ' Slot 12 becomes the mean of the twelve monthly means; for example, a sum of 1800
            ' gives 150.
            If ghi(12) <> -999 Then ghi(12) = ghi(12) / 12 Else ghi(12) = -999
            If dhi(12) <> -999 Then dhi(12) = dhi(12) / 12 Else dhi(12) = -999
            If bni(12) <> -999 Then bni(12) = bni(12) / 12 Else bni(12) = -999
            If tdi(12) <> -999 Then tdi(12) = tdi(12) / 12 Else tdi(12) = -999
            If tti(12) <> -999 Then tti(12) = tti(12) / 12 Else tti(12) = -999
            If ffi(12) <> -999 Then ffi(12) = ffi(12) / 12 Else ffi(12) = -999
            If ffei(12) <> -999 And ffni(12) <> -999 Then
                ffei(12) = ffei(12) / 12
                ffni(12) = ffni(12) / 12

                ' After the month loop m is 12, so ffni(m) and ffei(m) read the annual slot.
                If ffei(12) > 0 Then
                    ddi(12) = CShort(90 - RDTODG * Atan(ffni(m) / ffei(12)))
                ElseIf ffei(m) < 0 Then
                    ddi(12) = CShort(270 - RDTODG * Atan(ffni(m) / ffei(12)))
                Else
                    If ffni(12) > 0 Then
                        ddi(12) = 360
                    ElseIf ffni(12) < 0 Then
                        ddi(12) = 180
                    End If
                End If
            Else
                ddi(12) = -999
            End If
            If ppi(12) <> -999 Then ppi(12) = ppi(12) / 12 Else ppi(12) = -999
            If irdmon(12) <> -999 Then irdmon(12) = irdmon(12) / 12 Else irdmon(12) = -999
            If aotdbi(12) <> -999 Then aotdbi(12) = aotdbi(12) / 12 Else aotdbi(12) = -999
            ' If 60 or more hours still exceed Gcs after the corrections, the import is rejected
            ' with "106".
            If (grenze_gh_0 + gh_max_count) >= 60 Then
                check_timedifference()
                Call reset_params_import_hour()
                Throw New Exception("106")
            End If
            If anz_imp_ta Then
                For m = 0 To 11
                    tage = DaysPerMonth(m)
                    ' A 30-day month with more than 480 valid hours gets full daily and monthly
                    ' statistics. Below 150 (5 per day) all its temperatures are cleared, and in
                    ' between they are left as read.
                    If anz_werte(m, 4) > tage * 16 Then
                        dofy = dofm + tnr(m + 1, sy(m + 1))
                        tmonmax = -50
                        tmonmin = 40
                        tmin_sum = 0
                        tmax_sum = 0
                        For dofm = 0 To tage - 1
                            dofy = tnr(m + 1, sy(m + 1)) + dofm
                            tmin = 60
                            tmax = -80
                            ' tatt starts at 5 and takes any morning hour in which the month's
                            ' running minimum dropped. It is floored at 4 below.
                            tatt = 5
                            taday(dofy) = 0
                            anzta = 0
                            For x1 = 0 To 23
                                If ta(dofy, x1) > tmonmax Then tmonmax = ta(dofy, x1)
                                If ta(dofy, x1) < tmonmin And ta(dofy, x1) > -999 Then
                                    tmonmin = ta(dofy, x1)
                                    If x1 < 12 Then tatt = x1
                                End If
                                If ta(dofy, x1) > tmax Then tmax = ta(dofy, x1)
                                If ta(dofy, x1) < tmin And ta(dofy, x1) > -999 Then tmin = ta(dofy, x1)
                                If ta(dofy, x1) > -999 Then
                                    taday(dofy) += ta(dofy, x1)
                                    anzta += 1
                                End If

                            Next
                            taminday(dofy) = tmin
                            ' A daily mean needs more than 12 valid hours.
                            If anzta > 12 Then
                                taday(dofy) /= anzta
                            Else
                                taday(dofy) = -999
                            End If

                            tat(dofy) = tatt
                            If tat(dofy) < 4 Then tat(dofy) = 4
                            tamaxday(dofy) = tmax
                            tmin_sum = tmin + tmin_sum
                            tmax_sum = tmax + tmax_sum
                        Next
                        ' The daily extremes are averaged over every day of the month, and minti
                        ' and maxti take the month's extremes.
                        tamindm(m) = (tmin_sum / tage)
                        tamaxdm(m) = (tmax_sum / tage)
                        minti(m) = tmonmin
                        maxti(m) = tmonmax

                    ElseIf anz_werte(m, 4) < tage * 5 Then
                        For dofm = 0 To tage - 1
                            dofy = dofm + tnr(m + 1, sy(m + 1))
                            taday(dofy) = -999
                            taminday(dofy) = -999
                            tamaxday(dofy) = -999
                            For hi = 0 To 23
                                ta(dofy, hi) = -999
                            Next
                        Next
                    End If
                Next
                ' CM_read, DiffuseBeam2 and CloudFactor run after the temperature statistics; the
                ' branch without temperatures calls them in the same order.
                CM_read()
                DiffuseBeam2()
                CloudFactor()
                If anz_imp_td Then
                    For m = 0 To 11
                        tage = DaysPerMonth(m)
                        dofy = dofm + tnr(m + 1, sy(m + 1))
                        For dofm = 0 To tage - 1
                            dofy = tnr(m + 1, sy(m + 1)) + dofm
                            For x1 = 0 To 23
                                ' rh is the ratio ep(td) / ep(ta) as a percentage; a ratio of 0.5
                                ' gives 50. If td is not below ta, td is set to ta and rh to 100.
                                If td(dofy, x1) = -999 Or ta(dofy, x1) = -999 Then
                                    rh(dofy, x1) = -999
                                ElseIf td(dofy, x1) < ta(dofy, x1) Then
                                    rh(dofy, x1) = (ep(td(dofy, x1)) / ep(ta(dofy, x1))) * 100
                                Else
                                    td(dofy, x1) = ta(dofy, x1)
                                    rh(dofy, x1) = 100
                                End If
                            Next
                        Next
                    Next
                Else

                    For m = 0 To 11
                        tage = DaysPerMonth(m)
                        dofy = dofm + tnr(m + 1, sy(m + 1))
                        For dofm = 0 To tage - 1
                            dofy = tnr(m + 1, sy(m + 1)) + dofm
                            For x1 = 0 To 23
                                rh(dofy, x1) = -999
                            Next
                        Next
                    Next
                End If

                ' Temperatures came from the file, so none are generated; the branch without ta
                ' sets this flag to True.
                generate_temperature_for_hourlyimportdata = False
            Else
                ' Without a ta column, every daily and monthly temperature value and every rh
                ' becomes -999.
                CM_read()
                For dofy = 0 To 365
                    taday(dofy) = -999
                Next
                DiffuseBeam2()
                CloudFactor()
                For m = 0 To 11
                    minti(m) = -999
                    maxti(m) = -999
                    tamindm(m) = -999
                    tamaxdm(m) = -999
                    tage = DaysPerMonth(m)
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    For dofm = 0 To tage - 1
                        dofy = tnr(m + 1, sy(m + 1)) + dofm
                        taday(dofy) = -999
                        taminday(dofy) = -999
                        tamaxday(dofy) = -999
                    Next
                Next

                generate_temperature_for_hourlyimportdata = True
                For m = 0 To 11
                    tage = DaysPerMonth(m)
                    dofy = dofm + tnr(m + 1, sy(m + 1))
                    For dofm = 0 To tage - 1
                        dofy = tnr(m + 1, sy(m + 1)) + dofm
                        For x1 = 0 To 23
                            rh(dofy, x1) = -999
                        Next
                    Next
                Next
            End If

            ' CBool(-1) is True and CBool(0) is False. imp_rd follows the rr column, and the daily
            ' flags are cleared because the data came in hourly.
            imp_gh = CBool(anz_imp_gh)
            imp_dh = CBool(anz_imp_dh)
            imp_ta = CBool(anz_imp_ta)
            imp_td = CBool(anz_imp_td)
            imp_ff = CBool(anz_imp_ff)
            imp_dd = CBool(anz_imp_dd)
            imp_pp = CBool(anz_imp_pp)
            imp_ld = CBool(anz_imp_il)
            imp_rr = CBool(anz_imp_rr)
            imp_rd = CBool(anz_imp_rr)
            imp_ad = CBool(anz_imp_ad)
            imp_ghd = False
            imp_tad = False
            imp_tdd = False
            imp_ffd = False
            imp_ppd = False
            imp_rrd = False
            imp_aod = False
            If imp_gh Then
                For m = 0 To 12
                    ghi_imp(m) = ghi(m)
                Next
            End If
            ' dhi_imp defaults to -999 and is filled from DhMonth only when dh was imported.
            For m = 0 To 12
                dhi_imp(m) = -999
            Next
            If imp_dh Then
                For m = 0 To 12
                    dhi_imp(m) = DhMonth(m)
                Next
            End If
            If imp_ta Then
                For m = 0 To 12
                    tti_imp(m) = tti(m)
                Next
            End If
            If imp_ff Then
                For m = 0 To 12
                    ffi_imp(m) = ffi(m)
                Next
            End If
            If imp_rr Then
                For m = 0 To 12
                    rri_imp(m) = rri(m)
                    rdi_imp(m) = rdi(m)
                Next
            End If
            If imp_td Then
                For m = 0 To 12
                    tdi_imp(m) = tdi(m)
                Next
            End If
            If imp_ad Then
                For m = 0 To 12
                    aod_imp(m) = aotdbi(m)
                Next
            End If
        Catch ex As Exception
            ' Any failure after reading is reported as "106" after the import state is reset.
            Call reset_params_import_hour()
            Throw New Exception("106")
        End Try

    End Sub

    ''' <summary>
    ''' In-memory form of Import_hourly_values: rows 0 to 3 of imp hold hourly Gh, dh, Ta and FF in
    ''' the order of impdata4, one column per hour of the year. Rows whose first hour is -999 are
    ''' not imported. The values go through the file import's own processing, and STyp 6 keeps them
    ''' from being reset by the chain.
    ''' </summary>
    Friend Sub Import_hourly_values_dll(imp As mnd_class1.impdataH)
        ' Positions in this list match the rows of imp.fd, so row r writes a column named
        ' names(r).
        Dim names() As String = {"gh", "dh", "ta", "ff"}
        Dim rows = Enumerable.Range(0, 4).Where(Function(r) imp.fd(r, 0) > -999).ToArray()
        ' The first line contains "mn" without "daily" or "lon=", so the importer picks layout 1
        ' with no time shift; the second line names the columns.
        Dim sb As New System.Text.StringBuilder("mn" & vbLf & "m" & vbTab & "dm" & vbTab & "h")
        For Each r In rows
            sb.Append(vbTab & names(r))
        Next
        For m As Short = 0 To 11
            For dofm As Short = 0 To DaysPerMonth(m) - 1
                Dim dy As Short = dofm + tnr(m + 1, sy(m + 1))
                For h As Short = 0 To 23
                    ' Month and day are written from 1 because the importer subtracts 1. Hours
                    ' start at 0, so the first row's hour 0 keeps hours as they stand.
                    sb.Append(vbLf & (m + 1) & vbTab & (dofm + 1) & vbTab & h)
                    For Each r In rows
                        ' Each hour's value sits at column dy * 24 + h; day 31, hour 5 is column
                        ' 749. InvariantCulture writes a decimal point, which Val reads.
                        sb.Append(vbTab & imp.fd(r, dy * 24 + h).ToString(System.Globalization.CultureInfo.InvariantCulture))
                    Next
                Next
            Next
        Next
        ' The temporary file is deleted in Finally, so it is removed even when the import throws.
        Dim tmp As String = IO.Path.GetTempFileName()
        Try
            IO.File.WriteAllText(tmp, sb.ToString())
            Import_hourly_values(tmp)
        Finally
            IO.File.Delete(tmp)
        End Try
        ' STyp is set only when Import_hourly_values returned without throwing.
        STyp = 6
    End Sub

End Module
