' Fills column iii of shared monthly station arrays with one station's values read from SQLite.
' Indexes 0 to 11 hold the months and index 12 holds an annual figure. The st argument picks one
' element to load, and st 0 loads radiation, temperature, wind speed, wind direction,
' precipitation, sunshine, dew point and the rd table in one pass, while STyp 8 switches several
' of these to tmy3 tables. Every query is keyed by the shared SIndex, and a station with no
' matching row gets -999 in all 13 slots. The wind direction step reads FFi2 for the same column,
' so wind speed must be loaded first: the st 0 path does this by its order, and a lone st 5 call
' relies on an earlier st 4 call.
Imports System.Math
Imports MN8.Shared.DataLayer
Imports PVModelling.MinuteSplitter
Imports System.Data.SQLite
Imports RdmTools.Lib

Partial Public Module InterPolation

#Region " Variables "

#End Region


    ''' <summary>
    ''' Reads station SIndex into column iii of the arrays chosen by st and returns nothing. The
    ''' caller must set SIndex, STyp, Period_Adaption and Period_AdaptionR before the call, because
    ''' every query and table choice below depends on them.
    ''' </summary>
    Friend Sub ReadSta(ByVal iii As Short, ByVal st As Short)
        Static data(0 To 12) As Single
        Dim merk, merkk As Short
        Dim matrix1 As String
        Dim merxx1(0 To 12) As Single
        Dim merxx2(0 To 12) As Single
        Dim merxx3(0 To 12) As Single
        Dim merxx4(0 To 12) As Single
        Dim merxx5(0 To 11) As Single
        Dim stoff As String
        Dim v1, v2 As Single
        Dim sqlt As String
        Dim ifx2 As SQLiteDataReader = Nothing
        Dim wahl_tt As String = ""
        Dim wahl_rr As String = ""
        Dim wahl_dd As Single
        Dim monthKey As String
        ' Period_Adaption picks the table suffix for temperature, wind speed, dew point and
        ' precipitation. Any value other than 0 or 1 leaves both suffixes empty, so the bare table
        ' names such as mn80xt_tt are queried.
        Select Case Period_Adaption
            Case 0
                wahl_tt = "_6190"
                wahl_rr = "_6190"
            Case 1
                wahl_tt = "_0019"
                wahl_rr = "_0019"
        End Select
        ' st 0 loads every element except the diffuse table, and st 2 loads nothing. An unlisted
        ' st also loads nothing but still reaches the reset of SIF at the end.
        Select Case st
            Case 0
                If STyp = 8 Then
                    sqlt = "SELECT * FROM radiation_tmy3 WHERE wmonr = " & SIndex
                Else
                    ' Non-TMY3 radiation rows are split by their end year y2. Period_AdaptionR 0
                    ' keeps rows ending in 1998 or earlier, and any other value keeps rows ending
                    ' after 1998.
                    If Period_AdaptionR = 0 Then
                        sqlt = "SELECT * FROM mn80xt_gh WHERE wmonr = " & SIndex & " AND y2 <= 1998 "
                    Else
                        sqlt = "SELECT * FROM mn80xt_gh WHERE wmonr = " & SIndex & " AND y2 > 1998 "
                    End If
                End If

                ifx2 = dbHelper.GetReader(sqlt)

                If ifx2.HasRows Then
                    ' Each row overwrites the same 13 slots, and the annual slot is reset at the
                    ' start of each row, so when several rows match, the last one read wins.
                    Do While ifx2.Read()
                        GHi2(12, iii) = 0
                        For merk = 0 To 11
                            ' monthKey is a String, so merk + 1 becomes the text 1 to 12 and the
                            ' columns read are gh1 through gh12.
                            monthKey = merk + 1
                            GHi2(merk, iii) = CSng(ifx2("gh" + monthKey))
                            GHi2(12, iii) += GHi2(merk, iii)
                        Next
                        ' The annual radiation slot is the mean of the twelve months; for example,
                        ' months summing to 1200 give 100.
                        GHi2(12, iii) /= 12
                        ' The year span of the last radiation row read is kept in the shared
                        ' fields nearestGh_y1 and nearestGh_y2, and the satellite share is set to
                        ' 0 for each row.
                        nearestGh_y1 = CShort(ifx2("y1"))
                        nearestGh_y2 = CShort(ifx2("y2"))
                        Gh_share_satellite = 0
                    Loop
                Else
                    For merk = 0 To 12  'no satellite data available
                        ' All 13 slots, including the annual one, get the missing marker -999. The
                        ' direction step below treats any value not above -900 as missing.
                        GHi2(merk, iii) = -999
                    Next
                End If
                ' Each reader is closed before ifx2 is reused for the next query. The last reader
                ' of the st 0 path is closed by the check after the Select.
                ifx2.Close()

                If STyp = 8 Then
                    sqlt = "SELECT * FROM temperature_tmy3 WHERE wmonr = " & SIndex
                Else
                    ' The suffix selects the period table; for example, Period_Adaption 1 gives
                    ' mn80xt_tt_0019.
                    sqlt = "SELECT * FROM mn80xt_tt" + wahl_tt + " WHERE wmonr = " & SIndex
                End If

                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        TTi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            TTi2(merk, iii) = CSng(ifx2("tt" + monthKey))
                            TTi2(12, iii) += TTi2(merk, iii)
                        Next
                        ' The annual temperature slot is the mean of the twelve months.
                        TTi2(12, iii) /= 12
                    Loop
                Else
                    For merk = 0 To 12
                        TTi2(merk, iii) = -999
                    Next
                End If
                ifx2.Close()
                If STyp = 8 Then
                    sqlt = "SELECT * FROM windspeed_tmy3 WHERE wmonr = " & SIndex
                Else
                    ' Wind speed uses the same suffix as temperature, so its period always follows
                    ' Period_Adaption.
                    sqlt = "SELECT * FROM mn80xt_ff" + wahl_tt + " WHERE wmonr = " & SIndex
                End If
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        FFi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            FFi2(merk, iii) = CSng(ifx2("ff" + monthKey))
                            FFi2(12, iii) += FFi2(merk, iii)
                        Next
                        ' The annual wind speed slot is the monthly mean, which the direction step
                        ' tests for a positive value.
                        FFi2(12, iii) /= 12
                    Loop
                Else
                    For merk = 0 To 12
                        FFi2(merk, iii) = -999
                    Next
                End If
                ifx2.Close()
                If STyp = 8 Then
                    sqlt = "SELECT * FROM winddirection_tmy3 WHERE wmonr = " & SIndex
                Else
                    sqlt = "SELECT * FROM mn80xt_dd WHERE wmonr = " & SIndex
                End If
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        ' The annual slot first collects a plain sum of the bearings and serves
                        ' only as a flag. Once any month is missing, it becomes -999 and stays so,
                        ' because later adds are skipped.
                        DDi2(12, iii) = 0
                        v1 = 0
                        v2 = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            DDi2(merk, iii) = CSng(ifx2("dd" + monthKey))
                            If DDi2(12, iii) <> -999 Then DDi2(12, iii) += DDi2(merk, iii)
                            ' A month counts only if its direction, its wind speed for the same
                            ' column and the annual flag are all present. FFi2 must therefore
                            ' already hold this station's speeds.
                            If DDi2(merk, iii) > -900 And FFi2(merk, iii) > -900 And DDi2(12, iii) <> -999 Then
                                ' Each month is a vector of length FFi2 at bearing DDi2, and
                                ' DGTORD converts degrees to radians. A calm month adds
                                ' nothing, so windy months dominate the mean direction.
                                v2 = CSng(FFi2(merk, iii) * Cos(DDi2(merk, iii) * DGTORD) + v2) 'Nordrichtung
                                v1 = CSng(FFi2(merk, iii) * Sin(DDi2(merk, iii) * DGTORD) + v1) 'Ostrichtung
                            Else
                                ' One missing month is enough to withhold the annual direction,
                                ' even if the other eleven are present.
                                DDi2(12, iii) = -999
                            End If
                        Next
                        If DDi2(12, iii) <> -999 Then
                            ' A station whose mean speed is zero or -999 gets no annual direction.
                            If FFi2(12, iii) <= 0 Then
                                DDi2(12, iii) = -999
                            Else
                                ' The angle from atan is measured from east, and 90 minus it gives
                                ' the compass bearing clockwise from north. RDTODG converts
                                ' radians to degrees. For example, v1 = 1 and v2 = 1 gives 90 - 45
                                ' = 45.
                                If v1 > 0 Then
                                    DDi2(12, iii) = CSng(90 - RDTODG * Atan(v2 / v1))
                                ElseIf v1 < 0 Then
                                    ' A negative v1 means the east component points west, so 180
                                    ' is added. For example, v1 = -1 and v2 = 1 gives Atan(-1) =
                                    ' -45 degrees and 270 + 45 = 315, which is north-west.
                                    DDi2(12, iii) = CSng(90 + 180 - RDTODG * Atan(v2 / v1))
                                ElseIf v2 > 0 Then
                                    ' With no east component, the bearing is due north, written as
                                    ' 360 rather than 0, or due south as 180.
                                    DDi2(12, iii) = 360
                                ElseIf v2 < 0 Then
                                    DDi2(12, iii) = 180
                                End If
                            End If
                        End If
                    Loop
                Else
                    For merk = 0 To 12
                        DDi2(merk, iii) = -999
                    Next
                End If
                ifx2.Close()
                ' Precipitation uses wahl_rr, which the Select at the top sets to the same suffix
                ' as wahl_tt.
                sqlt = "SELECT * FROM mn80xt_rr" + wahl_rr + " WHERE wmonr = " & SIndex
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        ' Unlike radiation and temperature, the annual precipitation slot keeps
                        ' the sum of the twelve months; for example, twelve months of 50 give 600.
                        RRi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            RRi2(merk, iii) = CSng(ifx2("rr" + monthKey))
                            RRi2(12, iii) += RRi2(merk, iii)
                        Next
                    Loop
                Else
                    For merk = 0 To 12
                        RRi2(merk, iii) = -999
                    Next
                End If
                ifx2.Close()
                ' Sunshine has no TMY3 or period variant, so the same table serves every STyp and
                ' period.
                sqlt = "SELECT * FROM mn80xt_sd WHERE wmonr = " & SIndex
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        ' The annual sunshine slot is the sum of the months, not their mean.
                        Sdi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            Sdi2(merk, iii) = CSng(ifx2("sd" + monthKey))
                            Sdi2(12, iii) += Sdi2(merk, iii)
                        Next
                    Loop
                Else
                    For merk = 0 To 12
                        Sdi2(merk, iii) = -999
                    Next
                End If
                ifx2.Close()
                If STyp = 8 Then
                    sqlt = "SELECT * FROM dewpoint_tmy3 WHERE wmonr = " & SIndex
                Else
                    ' Dew point follows the temperature suffix, so it always uses the same period
                    ' as temperature.
                    sqlt = "SELECT * FROM mn80xt_td" + wahl_tt + " WHERE wmonr = " & SIndex
                End If

                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        Tdi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            Tdi2(merk, iii) = CSng(ifx2("td" + monthKey))
                            Tdi2(12, iii) += Tdi2(merk, iii)
                        Next
                        ' The annual dew point slot is the monthly mean, like temperature.
                        Tdi2(12, iii) /= 12
                    Loop
                Else
                    For merk = 0 To 12
                        Tdi2(merk, iii) = -999
                    Next
                End If
                ifx2.Close()
                ' The rd table has no TMY3 or period variant, and its annual slot is the sum of
                ' the months.
                sqlt = "SELECT * FROM mn80xt_rd WHERE wmonr = " & SIndex
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        Rdi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            Rdi2(merk, iii) = CSng(ifx2("rd" + monthKey))
                            Rdi2(12, iii) += Rdi2(merk, iii)
                        Next
                    Loop
                Else
                    ' The reader from this last query stays open here and is closed after the
                    ' Select.
                    For merk = 0 To 12
                        Rdi2(merk, iii) = -999
                    Next
                End If

            ' Cases 1 and 3 to 10 repeat a single step of the st 0 path for one element and leave
            ' the other arrays untouched. They do not close their reader, which the final check
            ' does.
            Case 1  'Strahlung
                If STyp = 8 Then
                    sqlt = "SELECT * FROM radiation_tmy3 WHERE wmonr = " & SIndex
                Else
                    If Period_AdaptionR = 0 Then
                        ' The same end-year split as in the st 0 path applies, so both paths pick
                        ' identical radiation rows.
                        sqlt = "SELECT * FROM mn80xt_gh WHERE wmonr = " & SIndex & " AND y2 <= 1998 "
                    Else
                        sqlt = "SELECT * FROM mn80xt_gh WHERE wmonr = " & SIndex & " AND y2 > 1998 "
                    End If
                End If
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        GHi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            GHi2(merk, iii) = CSng(ifx2("gh" + monthKey))
                            GHi2(12, iii) += GHi2(merk, iii)
                        Next
                        GHi2(12, iii) /= 12
                        ' As in the st 0 path, the year span of the last row read is kept, and the
                        ' satellite share is set to 0.
                        nearestGh_y1 = CShort(ifx2("y1"))
                        nearestGh_y2 = CShort(ifx2("y2"))
                        Gh_share_satellite = 0
                    Loop
                Else
                    For merk = 0 To 12   'no satellite data available
                        GHi2(merk, iii) = -999
                    Next
                End If
            Case 3  'Lufttemperatur
                If STyp = 8 Then
                    sqlt = "SELECT * FROM temperature_tmy3 WHERE wmonr = " & SIndex
                Else
                    sqlt = "SELECT * FROM mn80xt_tt" + wahl_tt + " WHERE wmonr = " & SIndex
                End If
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        TTi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            TTi2(merk, iii) = CSng(ifx2("tt" + monthKey))
                            TTi2(12, iii) += TTi2(merk, iii)
                        Next
                        ' The annual slot is the monthly mean, as in the st 0 path.
                        TTi2(12, iii) /= 12
                    Loop
                Else
                    For merk = 0 To 12
                        TTi2(merk, iii) = -999
                    Next
                End If
            Case 4 'Windgeschwindigkeit
                If STyp = 8 Then
                    sqlt = "SELECT * FROM windspeed_tmy3 WHERE wmonr = " & SIndex
                Else
                    sqlt = "SELECT * FROM mn80xt_ff" + wahl_tt + " WHERE wmonr = " & SIndex
                End If
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        FFi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            FFi2(merk, iii) = CSng(ifx2("ff" + monthKey))
                            FFi2(12, iii) += FFi2(merk, iii)
                        Next
                        ' The annual mean speed computed here is what a later st 5 call for this
                        ' column tests before deriving an annual direction.
                        FFi2(12, iii) /= 12
                    Loop
                Else
                    For merk = 0 To 12
                        FFi2(merk, iii) = -999
                    Next

                End If
            ' Run alone, this step reads whatever FFi2 holds for column iii, so correct annual
            ' directions need a prior st 4 call for the same station and column.
            Case 5 'Windrichtung
                If STyp = 8 Then
                    sqlt = "SELECT * FROM winddirection_tmy3 WHERE wmonr = " & SIndex
                Else
                    sqlt = "SELECT * FROM mn80xt_dd WHERE wmonr = " & SIndex
                End If
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        DDi2(12, iii) = 0
                        v1 = 0
                        v2 = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            DDi2(merk, iii) = CSng(ifx2("dd" + monthKey))
                            If DDi2(12, iii) <> -999 Then DDi2(12, iii) += DDi2(merk, iii)
                            If DDi2(merk, iii) > -900 And FFi2(merk, iii) > -900 And DDi2(12, iii) <> -999 Then
                                v2 = CSng(FFi2(merk, iii) * Cos(DDi2(merk, iii) * DGTORD) + v2) 'Nordrichtung
                                v1 = CSng(FFi2(merk, iii) * Sin(DDi2(merk, iii) * DGTORD) + v1) 'Ostrichtung
                            Else
                                DDi2(12, iii) = -999
                            End If
                        Next
                        ' The missing-month flag, the zero-speed test and the quadrant choice
                        ' below match the st 0 path exactly.
                        If DDi2(12, iii) <> -999 Then
                            If FFi2(12, iii) <= 0 Then
                                DDi2(12, iii) = -999
                            Else
                                If v1 > 0 Then
                                    DDi2(12, iii) = CSng(90 - RDTODG * Atan(v2 / v1))
                                ElseIf v1 < 0 Then
                                    DDi2(12, iii) = CSng(90 + 180 - RDTODG * Atan(v2 / v1))
                                ElseIf v2 > 0 Then
                                    DDi2(12, iii) = 360
                                ElseIf v2 < 0 Then
                                    DDi2(12, iii) = 180
                                End If
                            End If
                        End If

                    Loop
                Else
                    For merk = 0 To 12
                        DDi2(merk, iii) = -999
                    Next
                End If
            Case 6  'Niederschlag
                sqlt = "SELECT * FROM mn80xt_rr" + wahl_rr + " WHERE wmonr = " & SIndex
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        RRi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            RRi2(merk, iii) = CSng(ifx2("rr" + monthKey))
                            ' The annual precipitation slot is a sum, as in the st 0 path.
                            RRi2(12, iii) += RRi2(merk, iii)
                        Next
                    Loop
                Else
                    For merk = 0 To 12
                        RRi2(merk, iii) = -999
                    Next
                End If
            Case 7
                sqlt = "SELECT * FROM mn80xt_sd WHERE wmonr = " & SIndex 'Sonnenscheindauer
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        Sdi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            Sdi2(merk, iii) = CSng(ifx2("sd" + monthKey))
                            ' The annual sunshine slot is a sum of the months.
                            Sdi2(12, iii) += Sdi2(merk, iii)
                        Next
                    Loop
                Else
                    For merk = 0 To 12
                        Sdi2(merk, iii) = -999
                    Next
                End If
            Case 8
                If STyp = 8 Then  'Taupunkt
                    sqlt = "SELECT * FROM dewpoint_tmy3 WHERE wmonr = " & SIndex
                Else
                    ' The dew point table carries the same period suffix as temperature.
                    sqlt = "SELECT * FROM mn80xt_td" + wahl_tt + " WHERE wmonr = " & SIndex
                End If
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        Tdi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            Tdi2(merk, iii) = CSng(ifx2("td" + monthKey))
                            Tdi2(12, iii) += Tdi2(merk, iii)
                        Next
                        ' The annual dew point slot is the monthly mean.
                        Tdi2(12, iii) /= 12
                    Loop
                Else
                    For merk = 0 To 12
                        Tdi2(merk, iii) = -999
                    Next
                End If
            Case 9
                sqlt = "SELECT * FROM mn80xt_rd WHERE wmonr = " & SIndex 'gestreute Strahlung
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        Rdi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            Rdi2(merk, iii) = CSng(ifx2("rd" + monthKey))
                            ' The annual slot for this table is a sum of the months.
                            Rdi2(12, iii) += Rdi2(merk, iii)
                        Next
                    Loop
                Else
                    For merk = 0 To 12
                        Rdi2(merk, iii) = -999
                    Next
                End If
            Case 10 'TMY3 defines Gb, Gd und Gh only
                ' Diffuse radiation is always read from the TMY3 table, whatever STyp is.
                sqlt = "SELECT * FROM diffuse_tmy3 WHERE wmonr = " & SIndex
                ifx2 = dbHelper.GetReader(sqlt)
                If ifx2.HasRows Then
                    Do While ifx2.Read()
                        Dhi2(12, iii) = 0
                        For merk = 0 To 11
                            monthKey = merk + 1
                            Dhi2(merk, iii) = CSng(ifx2("dh" + monthKey))
                            ' The annual diffuse slot is the sum of the months, not their mean.
                            Dhi2(12, iii) += Dhi2(merk, iii)
                        Next
                    Loop
                Else
                    For merk = 0 To 12
                        Dhi2(merk, iii) = -999
                    Next
                End If
            ' st 2 loads nothing and leaves ifx2 as Nothing.
            Case 2
        End Select
        ' Closes the reader left open by whichever case ran. For st 2 or an unlisted st no reader
        ' exists, so the Nothing check skips the close.
        If ifx2 IsNot Nothing Then ifx2.Close()
        ' SIF is set to -1 on every exit that reaches this line, whatever st was.
        SIF = -1
    End Sub
End Module
