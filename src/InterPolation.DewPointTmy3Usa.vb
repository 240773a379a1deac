' Estimates twelve monthly dew-point values and an annual mean for the current site by
' distance-weighting nearby stations, and derives a humidity value for each; it also reads region
' codes from a gridded random-access file. TdInterPolGeo_tmy3usa loads a dew-point table and a
' station table. It filters stations by a latitude/longitude box that widens step by step until
' enough rows match, switching once to a second pair of tables. It then ranks candidates by a
' latitude- and altitude-weighted distance and keeps at most six. Results go to the shared tdi and
' rhi arrays, with index 12 as the annual value, and to NStatTdFlag; when no station qualifies or
' an exception occurs, they are set to -999 and zonalmean_td is called. SRegion and GRegion read
' the same grid row for a coordinate; SRegion fills an empty cell from a neighbour and remaps the
' code, while GRegion returns the raw cell.
Imports MN8.Shared.DataLayer
Partial Public Module InterPolation

    ''' <summary>
    ''' The search radius distest4 (200, 300, 500, 1000, 2000, 3000) also scales the weights, so the
    ''' label reached decides both which stations qualify and how steeply their weights fall off.
    ''' Control moves between radii only by GoTo; each time execution reaches the filtering loop
    ''' below, the candidate count i restarts at 0.
    ''' </summary>
    Friend Sub TdInterPolGeo_tmy3usa()
        Dim dist2 As Single
        Dim tdstat As Single
        Dim i, j, k, l, m, N As Short
        Dim latis1, latis2, longs1, longs2 As Short
        Dim latilat1, longilon1 As Single
        Dim SinLat1, CosLat1, SinLat2, CosLat2 As Single
        Dim SinLon1, CosLon1, SinLon2, CosLon2 As Single
        Dim test3, DistAngle As Single
        Dim dFulltDiff As Single
        Dim distest4 As Single
        Dim rowIndex As Integer
        Dim index3(120) As Short
        Dim statlist(120) As String
        Dim latilist1(120) As Single
        Dim altilist1(120) As Short
        Dim distlist1(120) As Single
        Dim longlist1(120) As Single
        Dim lok1(120) As String
        ' These hold the stations actually used; i is capped at 6 before anything is copied into
        ' them.
        Dim dist1(6) As Single
        Dim lati1(6) As Single
        Dim alti1(120) As Short
        Dim long1(6) As Single
        Dim long2(6) As Single
        Dim distest2 As Single
        ' Monthly dew point per selected station, -999 when the station has no row.
        Dim TdTmp(5) As Single

        NotPossFlag = 0

        Dim SumPower, NDataStat As Single
        Dim longf1, windfak, distest1 As Single
        Dim TdEst As Single
        Dim l1 As Short
        Dim tdMissing As Boolean = False

        Try
            Dim SQL = "SELECT * FROM dewpoint_tmy3"
            Dim SQL2 = "SELECT * FROM mn70_tmy3"
TryAgain:
            ' Both tables are reloaded here on every pass through TryAgain, so after the table
            ' switch the whole search starts again on the second pair of tables.
            Dim dwdata = dbHelper.GetDataTable(SQL, "data")
            Dim statdata = dbHelper.GetDataTable(SQL2, "stations")
            ' The annual slot serves as a running sum in the month loop, so it must start at zero.
            tdi(12) = 0
            distest4 = 200
            latis1 = latitude - 2
            latis2 = latitude + 2
            ' The longitude half-width grows as 2/cos so the box keeps a similar ground width away
            ' from the equator; where the cosine is at most 0.01 it is held at 179. Example: when
            ' Math.Cos(latrad) is 0.5, longf1 = 2 / 0.5 = 4.
            If Math.Cos(latrad) > 0.01 Then
                longf1 = Math.Round(2 / Math.Cos(latrad))
                If longf1 > 179 Then longf1 = 179
            Else
                longf1 = 179
            End If
            longs1 = longitude - longf1
            longs2 = longitude + longf1
            ' Wrapping into -180..180 can leave longs1 greater than longs2, which means the box
            ' crosses the ±180 meridian and the filter must use OR instead of AND. Example:
            ' longitude 178 with longf1 3 gives 175 and 181, which becomes -179, so the filter is
            ' lon > 175 or lon < -179.
            If longs2 > 180 Then longs2 = longs2 - 360
            If longs1 < -180 Then longs1 = longs1 + 360
            If longs1 > longs2 Then
                SQL2 = _
                        "lat > " & latis1 & " and lat < " & latis2 & " and (lon > " & _
                        longs1 & " or lon < " & longs2 & ")"
            Else
                SQL2 = _
                    "lat > " & latis1 & " and lat < " & latis2 & " and lon > " & longs1 & " and lon < " & _
                    longs2
            End If
            ' The string is a DataTable.Select filter expression, not SQL; SQL2 is reused for it
            ' and is reset to the station query only when the tables are switched.
            Dim Condition = SQL2
            Dim sort = "wmonr DESC"
            Dim row1 = dwdata.Select(Condition, sort, DataViewRowState.CurrentRows)
            ' More than ten rows at ±2 degrees keeps the 200 radius; two to ten rows widen the box
            ' to ±3 degrees and 300; one row or none goes to the Else branch.
            If row1.Length > 1 Then
                If row1.Length <= 10 Then
TryAgain300:
                    distest4 = 300
                    latis1 = latitude - 3
                    latis2 = latitude + 3
                    If Math.Cos(latrad) > 0.01 Then
                        longf1 = Math.Round(3 / Math.Cos((latrad)))
                        If longf1 > 179 Then longf1 = 179
                    Else
                        longf1 = 179
                    End If
                    longs1 = longitude - longf1
                    longs2 = longitude + longf1
                    If longs2 > 180 Then longs2 = longs2 - 360
                    If longs1 < -180 Then longs1 = longs1 + 360
                    If longs1 > longs2 Then
                        SQL2 = _
                                "lat > " & latis1 & " and lat < " & latis2 & " and (lon > " & _
                                longs1 & " or lon < " & longs2 & ")"
                    Else
                        SQL2 = _
                            "lat > " & latis1 & " and lat < " & latis2 & " and lon > " & longs1 & " and lon < " & _
                            longs2
                    End If
                    Condition = SQL2
                    sort = "wmonr DESC"
                    row1 = dwdata.Select(Condition, sort, DataViewRowState.CurrentRows)
                    ' If there are still ten or fewer rows at 300, the first occurrence loads the
                    ' second pair of tables and restarts from ±2 degrees. Because SQL no longer
                    ' matches the first query afterwards, the switch happens only once and later
                    ' passes fall through to 500.
                    If row1.Length <= 10 Then

                        If SQL = "SELECT * FROM dewpoint_tmy3" Then
                            SQL = "SELECT * FROM dewpoint_0009"
                            SQL2 = "SELECT * FROM mn80xt_stations"
                            GoTo TryAgain
                        End If
TryAgain500:
                        distest4 = 500
                        latis1 = latitude - 5
                        latis2 = latitude + 5
                        If Math.Cos(latrad) > 0.01 Then
                            longf1 = Math.Round(5 / Math.Cos((latrad)))
                            If longf1 > 179 Then longf1 = 179
                        Else
                            longf1 = 179
                        End If
                        longs1 = longitude - longf1
                        longs2 = longitude + longf1
                        If longs2 > 180 Then longs2 = longs2 - 360
                        If longs1 < -180 Then longs1 = longs1 + 360
                        If longs1 > longs2 Then
                            SQL2 =
                                    "lat > " & latis1 & " and lat < " & latis2 & " and (lon > " &
                                    longs1 & " or lon < " & longs2 & ")"
                        Else
                            SQL2 =
                                "lat > " & latis1 & " and lat < " & latis2 & " and lon > " & longs1 & " and lon < " &
                                longs2
                        End If
                        Condition = SQL2
                        sort = "wmonr DESC"
                        row1 = dwdata.Select(Condition, sort, DataViewRowState.CurrentRows)

                        ' Each further step (500, 1000, 2000, 3000) widens the box by the same
                        ' rule and is taken only while the filter returns ten rows or fewer; after
                        ' 3000 no further widening follows.
                        If row1.Length <= 10 Then
TryAgain1000:
                            distest4 = 1000
                            latis1 = latitude - 10
                            latis2 = latitude + 10
                            If Math.Cos(latrad) > 0.01 Then
                                longf1 = Math.Round(10 / Math.Cos((latrad)))
                                If longf1 > 179 Then longf1 = 179
                            Else
                                longf1 = 179
                            End If
                            longs1 = longitude - longf1
                            longs2 = longitude + longf1
                            If longs2 > 180 Then longs2 = longs2 - 360
                            If longs1 < -180 Then longs1 = longs1 + 360
                            If longs1 > longs2 Then
                                SQL2 =
                                        "lat > " & latis1 & " and lat < " & latis2 & " and (lon > " &
                                        longs1 & " or lon < " & longs2 & ")"
                            Else
                                SQL2 =
                                    "lat > " & latis1 & " and lat < " & latis2 & " and lon > " & longs1 & " and lon < " &
                                    longs2
                            End If
                            Condition = SQL2
                            sort = "wmonr DESC"
                            row1 = dwdata.Select(Condition, sort, DataViewRowState.CurrentRows)

                            If row1.Length <= 10 Then
TryAgain2000:
                                distest4 = 2000
                                latis1 = latitude - 20
                                latis2 = latitude + 20
                                If Math.Cos(latrad) > 0.01 Then
                                    longf1 = Math.Round(20 / Math.Cos((latrad)))
                                    If longf1 > 179 Then longf1 = 179
                                Else
                                    longf1 = 179
                                End If
                                longs1 = longitude - longf1
                                longs2 = longitude + longf1
                                If longs2 > 180 Then longs2 = longs2 - 360
                                If longs1 < -180 Then longs1 = longs1 + 360
                                If longs1 > longs2 Then
                                    SQL2 =
                                            "lat > " & latis1 & " and lat < " & latis2 & " and (lon > " &
                                            longs1 & " or lon < " & longs2 & ")"
                                Else
                                    SQL2 =
                                        "lat > " & latis1 & " and lat < " & latis2 & " and lon > " & longs1 & " and lon < " &
                                        longs2
                                End If
                                Condition = SQL2
                                sort = "wmonr DESC"
                                row1 = dwdata.Select(Condition, sort, DataViewRowState.CurrentRows)

                                If row1.Length <= 10 Then
TryAgain3000:
                                    distest4 = 3000
                                    latis1 = latitude - 30
                                    latis2 = latitude + 30
                                    If Math.Cos(latrad) > 0.01 Then
                                        longf1 = Math.Round(30 / Math.Cos((latrad)))
                                        If longf1 > 179 Then longf1 = 179
                                    Else
                                        longf1 = 179
                                    End If
                                    longs1 = longitude - longf1
                                    longs2 = longitude + longf1
                                    If longs2 > 180 Then longs2 = longs2 - 360
                                    If longs1 < -180 Then longs1 = longs1 + 360
                                    If longs1 > longs2 Then
                                        SQL2 =
                                                "lat > " & latis1 & " and lat < " & latis2 & " and (lon > " &
                                                longs1 & " or lon < " & longs2 & ")"
                                    Else
                                        SQL2 =
                                            "lat > " & latis1 & " and lat < " & latis2 & " and lon > " & longs1 &
                                            " and lon < " &
                                            longs2
                                    End If
                                    Condition = SQL2
                                    sort = "wmonr DESC"
                                    row1 = dwdata.Select(Condition, sort, DataViewRowState.CurrentRows)

                                End If

                            End If

                        End If
                    End If
                End If
            Else
                ' With at most one row the first time, the tables are switched; if the second pair
                ' also gives at most one row, the search jumps straight to 500 and skips 300.
                If SQL = "SELECT * FROM dewpoint_tmy3" Then
                    SQL = "SELECT * FROM dewpoint_0009"
                    SQL2 = "SELECT * FROM mn80xt_stations"
                    GoTo TryAgain
                End If
                GoTo TryAgain500
            End If

            i = 0
            ' Rows come sorted by wmonr descending, which fixes the candidate order when five or
            ' fewer are found and no distance sort is done.
            If row1.Length > 0 Then
                rowIndex = -1
                Do While rowIndex <> row1.Length - 1
                    rowIndex = rowIndex + 1

                    ' Rows with a null value in column index 4 get tdstat -999, which keeps them
                    ' out of both the direct-use test and the candidate list.
                    If Not IsDBNull(row1(rowIndex)(4)) Then
                        latilat1 = DGTORD * CType(row1(rowIndex)("lat"), Single)
                        longilon1 = DGTORD * CType(row1(rowIndex)("lon"), Single)

                        SinLon1 = Math.Sin(longilon1)
                        CosLon1 = Math.Cos(longilon1)
                        SinLon2 = Math.Sin(lonrad)
                        CosLon2 = Math.Cos(lonrad)
                        SinLat1 = Math.Sin(latilat1)
                        CosLat1 = Math.Cos(latilat1)
                        SinLat2 = Math.Sin(latrad)
                        CosLat2 = Math.Cos(latrad)
                        ' test3 is the chord between the two points taken as unit vectors on a
                        ' sphere, and 2·asin(chord/2) turns it into the central angle in radians.
                        test3 = Math.Sqrt(Math.Pow(CosLat1 * SinLon1 - CosLat2 * SinLon2, 2) + Math.Pow(CosLat1 * CosLon1 - CosLat2 * CosLon2, 2) + Math.Pow(SinLat1 - SinLat2, 2))
                        DistAngle = 2 * Math.Asin(test3 / 2)

                        If DistAngle < 0 Then
                            DistAngle = -DistAngle
                        End If
                        If DistAngle > Math.PI / 2 Then
                            DistAngle = DistAngle - Math.PI / 2
                        End If

                        ' windfak stretches distances by the latitude gap between site and
                        ' station, scaled further by the mean sine of both latitudes, so stations
                        ' north or south of the site rank farther than stations at the same angle
                        ' east or west.
                        windfak = 1 + 0.3 * Math.Abs(latrad - latilat1) * RDTODG * (1 + (SinLat1 + SinLat2) / 2)
                        ' The angle is scaled by 6378 and combined with 0.4 times the altitude
                        ' difference as a second component. Example: angle 0.01 and altitude gap
                        ' 100 give sqrt(63.78² + 40²) ≈ 75.3 before windfak is applied.
                        dist2 =
                            windfak *
                            Math.Sqrt(
                                Math.Pow(DistAngle * 6378, 2) +
                                (0.4 *
                                    (row1(rowIndex)("alt") - altitude)) ^ 2)

                        If dist2 < distest4 Then
                            tdstat = CType(row1(rowIndex)("td3"), Single)
                        End If

                    Else
                        tdstat = -999
                    End If

                    ' A station within 1 of the site with a valid td3 is used alone: the search
                    ' stops and TryAgainPolFlag200 takes all twelve months from it.
                    If dist2 <= 1 And tdstat > -990 Then
                        lok1(0) = CType(row1(rowIndex)("wmonr"), String)
                        dist1(0) = dist2
                        lati1(0) = CType(row1(rowIndex)("lat"), Single)
                        alti1(0) = CType(row1(rowIndex)("alt"), Short)
                        long1(0) = CType(row1(rowIndex)("lon"), Single)
                        i = 1
                        GoTo TryAgainPolFlag200
                    End If

                    ' Remaining stations inside the current radius with a valid td3 are collected;
                    ' i counts them and is the only size used afterwards.
                    If dist2 < distest4 And tdstat > -990 Then

                        ' The candidate arrays hold 121 entries (0..120) and grow beyond that.
                        If i > UBound(statlist) Then ReDim Preserve statlist(i), distlist1(i), latilist1(i), altilist1(i), longlist1(i), alti1(i)
                        i = i + 1
                        statlist(i - 1) = CType(row1(rowIndex)("wmonr"), String)
                        distlist1(i - 1) = dist2
                        latilist1(i - 1) = CType(row1(rowIndex)("lat"), Single)
                        altilist1(i - 1) = CType(row1(rowIndex)("alt"), Short)
                        longlist1(i - 1) = CType(row1(rowIndex)("lon"), Single)
                    End If

                Loop
            End If

            ' With no candidates the search moves to the next radius; 200 and 300 both jump to
            ' 500, and an empty result at 3000 gives up at TryAgainPolFlag0.
            If i = 0 Then
                Select Case distest4
                    Case 200 To 300
                        GoTo TryAgain500
                    Case 500
                        GoTo TryAgain1000
                    Case 1000
                        GoTo TryAgain2000
                    Case 2000
                        GoTo TryAgain3000
                    Case 3000
                        GoTo TryAgainPolFlag0
                End Select
            End If

            ' Fewer than three candidates is accepted from 500 upward; at 200 and 300 the radius
            ' is widened first.
            If i < 3 Then
                Select Case distest4
                    Case 200
                        GoTo TryAgain300
                    Case 300
                        GoTo TryAgain500
                End Select
            End If

            ' Array.Sort with keys and items orders the distances ascending and carries the
            ' station ids along. Each sorted station's altitude is found by looking its id up in
            ' the unsorted list, and only the six nearest are kept.
            If i > 5 Then
                Dim dist3 = New Single(i - 1) {}
                Dim lok2c = New String(i - 1) {}
                Array.Copy(distlist1, dist3, i)
                Array.Copy(statlist, lok2c, i)
                Array.Sort(dist3, lok2c)
                For k = 0 To i - 1
                    Dim index = CType(Array.IndexOf(statlist, lok2c(k)), Short)
                    alti1(k) = altilist1(index)
                Next

                If i > 6 Then i = 6

                Array.Copy(dist3, dist1, i)
                Array.Copy(lok2c, lok1, i)

            Else

                ' One to five candidates are copied in the order found, without sorting.
                If i > 0 Then
                    Array.Copy(distlist1, dist1, i)
                    Array.Copy(statlist, lok1, i)
                    Array.Copy(altilist1, alti1, i)
                End If

            End If

            For k = 0 To i - 1

                Condition = "wmonr =" & lok1(k)
                sort = "wmonr DESC"
                Dim row2 = statdata.Select(Condition, sort, DataViewRowState.CurrentRows)

                If row2.Length > 0 Then

                    long2(k) = CType(row2(0)("Lokaldb"), Single)

                End If


            Next
            ' For each month l1 (0..11), column td1..td12 is read for every selected station and
            ' combined into a weighted mean.
            For l1 = 0 To 11
                l = 0
                NDataStat = 0

                For j = 0 To i - 1
                    TdTmp(j) = -999

                    Condition = "wmonr = " & lok1(j)
                    sort = "wmonr DESC"
                    Dim row2 = dwdata.Select(Condition, sort, DataViewRowState.CurrentRows)

                    If row2.Length > 0 Then
                        TdTmp(j) = CType(row2(0)("td" & CType(l1 + 1, String)), Single)
                    Else
                        TdTmp(j) = -999
                    End If


                    ' The weight is (1 - f)² / f² with f = distance / radius, so it falls to zero
                    ' at the radius and grows steeply near the site. Example: with radius 200, a
                    ' station at 100 has f = 0.5 and weight 1, and one at 50 has f = 0.25 and
                    ' weight 9. Stations at distance 0 or with a dew point of -100 or lower get no
                    ' weight.
                    dFulltDiff = dist1(j) / distest4

                    If (TdTmp(j) > -100) And (dFulltDiff > 0) Then
                        NDataStat = NDataStat + (1 - dFulltDiff) ^ 2 / dFulltDiff ^ 2
                    End If
                Next j

                ' distest2 becomes the smallest positive distance, or 10000 if there is none, and
                ' is stored in nearestTa.
                distest1 = 2000
                distest2 = 10000

                For k = 0 To i - 1
                    If (dist1(k) > 0) And (dist1(k) < distest2) Then
                        distest2 = dist1(k)
                    End If
                Next k

                nearestTa = distest2

                ' distest1 ends as the smallest height of the site above any station lying within
                ' 1.5 times that nearest distance, starting from 2000.
                For k = 0 To i - 1
                    If dist1(k) < (distest2 * 1.5) Then
                        If (altitude - alti1(k)) < distest1 Then
                            distest1 = altitude - alti1(k)
                        End If
                    End If
                Next k


                SumPower = 0
                m = 0

                For k = 0 To i - 1
                    dFulltDiff = dist1(k) / distest4
                    If (TdTmp(k) > -100) And (dFulltDiff > 0) Then
                        ' When every such near station lies more than 200 below the site, dew
                        ' points are adjusted by 0.005 per unit of altitude difference, otherwise
                        ' by 0.002. Example: site 1000 and a station at 500 with dew point 10 give
                        ' 10 + (500 - 1000) × 0.005 = 7.5.
                        If distest1 > 200 Then
                            SumPower = SumPower + (TdTmp(k) + (alti1(k) - altitude) * 0.005) *
                                       ((1 - dFulltDiff) ^ 2 / dFulltDiff ^ 2)
                        Else
                            SumPower = SumPower + (TdTmp(k) + (alti1(k) - altitude) * 0.002) *
                                       ((1 - dFulltDiff) ^ 2 / dFulltDiff ^ 2)
                        End If

                    End If
                Next k

                ' A first station closer than 1 with a dew point above -80 is taken directly
                ' instead of the weighted mean; dist1(0) is the nearest only when the sort above
                ' ran.
                If (dist1(0) < 1) And (TdTmp(0) > -80) Then
                    TdEst = TdTmp(0)

                Else

                    ' NDataStat is the sum of the same weights, so SumPower / NDataStat is the
                    ' weighted mean; a month with no weighted station gets -999 and marks the
                    ' annual value as missing.
                    If NDataStat > 0 Then
                        TdEst = SumPower / NDataStat
                    Else
                        TdEst = -999
                        tdMissing = True


                    End If
                End If

                ' The monthly value is rounded to one decimal, and rhcalc receives it together
                ' with the month's tti value.
                tdi(l1) = Math.Round(TdEst, 1)
                N = i
                rhi(l1) = rhcalc(tdi(l1), tti(l1))

                ' The annual value is the mean of the twelve rounded monthly values. If any month
                ' is -999, the annual values are set to -999 instead.
                tdi(12) += tdi(l1)
            Next l1
            ' The annual humidity is computed from the averaged value before the missing check,
            ' which then overwrites both annual values.
            tdi(12) = tdi(12) / 12
            rhi(12) = rhcalc(tdi(12), tti(12))
            If tdMissing Then
                tdi(12) = -999
                rhi(12) = -999
            End If
            ' NStatTdFlag records how many stations, at most six, fed the estimate.
            NStatTdFlag = i

            Exit Sub

' On the single-station path, monthly values come straight from the station at lok1(0) without
' altitude adjustment. A missing month sets the annual dew point to -999 before the annual
' humidity is computed, and NStatTdFlag 99 marks this case.
TryAgainPolFlag200:
            For l1 = 0 To 11
                Condition = "wmonr = " & lok1(0)
                sort = "wmonr DESC"
                Dim row2 = dwdata.Select(Condition, sort, DataViewRowState.CurrentRows)

                If row2.Length > 0 Then

                    tdstat = CType(row2(0)("td" & CType(l1 + 1, String)), Single)

                Else
                    tdstat = -999

                End If

                tdi(l1) = Math.Round(tdstat, 1)
                If tdi(l1) < -990 Then tdMissing = True
                tdi(12) += tdi(l1)
                rhi(l1) = rhcalc(tdi(l1), tti(l1))
            Next l1

            tdi(12) = tdi(12) / 12
            If tdMissing Then tdi(12) = -999
            rhi(12) = rhcalc(tdi(12), tti(12))
            NStatTdFlag = 99 ' Flag for Dewpoint calculated only for one station

        Catch e As Exception
            ' Any exception inside the search leaves every monthly and annual value at -999 and
            ' NStatTdFlag at 0 before zonalmean_td is called.
            Dim theMessage As String
            theMessage = e.Message
            For l1 = 0 To 12
                tdi(l1) = -999
                rhi(l1) = -999
            Next l1
            tdi(12) = -999
            rhi(12) = -999
            NStatTdFlag = 0
            Call zonalmean_td()
        End Try
        Exit Sub

' Reached when no station lies even within the 3000 radius; it ends the same way as the exception
' handler.
TryAgainPolFlag0:
        For l1 = 0 To 12
            tdi(l1) = -999
            rhi(l1) = -999
        Next l1
        NStatTdFlag = 0
        Call zonalmean_td()

    End Sub

    ''' <summary>
    ''' The coordinate is turned into a cell of a grid of 5-unit squares: lcj is the record number,
    ''' counted down from 45, and lci is the column within that record. Example: lakox1 500 and
    ''' lakoy1 100 give lci = 4 and lcj = 45 - 5 = 40. The record length of 144 bytes matches the 72
    ''' Short elements of SregRast.
    ''' </summary>
    Public Function SRegion(datadirX As String, ByVal lakox1 As Single, ByVal lakoy1 As Single) As Short
        ' The row buffer is Static, so it keeps the last row read between calls; each call
        ' overwrites it.
        Static SregRast(71) As Short
        Dim lci As Object
        Dim lcj As Object
        Dim fnr As Object
        Dim MNReg1 As Object
        ' MNReg is not local; it is assigned along the way and ends holding the returned value.
        MNReg = 1
        lcj = 45 - Int((lakoy1 - 75) / 5)
        lci = Int((lakox1 - 480) / 5)

        ' FreeFile supplies an unused file number; the file is opened read-only and shared, and is
        ' closed right after the single read.
        fnr = FreeFile()
        FileOpen(fnr, datadirX & "SRegRast.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 144)
        ' Die Länge entspricht der Anzahl von 5-Grad-Quadraten in einer Zeile der Globalkarte.
        FileGet(fnr, SregRast, lcj)
        FileClose(fnr)

        MNReg = SregRast(lci)
        If MNReg = 0 Then
            ' Wenn das Meer exakt in einem 5-Grad-Quadrat liegt, werden die direkt benachbarten
            ' Quadrate hinsichtlich der meereovonregion ausgewertet.
            If (lci >= 0) And (lci <= 71) Then
                ' When the cell holds 0, the cell two columns to the left is tried. A positive
                ' value there is used, a column index below 2 gives 1, and a zero or negative
                ' neighbour leaves 0; a negative cell value itself gives 1.
                If SregRast(lci) >= 0 Then
                    MNReg = SregRast(lci)
                    If MNReg = 0 Then
                        If (lci - 2) >= 0 And (lci - 2) <= 71 Then
                            If SregRast(lci - 2) > 0 Then
                                MNReg = SregRast(lci - 2)
                                If MNReg = 0 Then
                                    MNReg = 1
                                End If
                            End If
                        Else
                            MNReg = 1
                        End If
                    End If
                Else
                    MNReg = 1
                End If
            End If
        End If

        ' Cell codes 1 to 16 are folded into 11 groups, for example 5 and 7 both become 4 and 8
        ' and 9 both become 6; any other code, including a remaining 0, returns 1.
        MNReg1 = 1

        Select Case MNReg
            Case 1
                MNReg1 = 1
            Case 2
                MNReg1 = 1
            Case 3
                MNReg1 = 2
            Case 4
                MNReg1 = 3
            Case 5
                MNReg1 = 4
            Case 6
                MNReg1 = 5
            Case 7
                MNReg1 = 4
            Case 8
                MNReg1 = 6
            Case 9
                MNReg1 = 6
            Case 10
                MNReg1 = 7
            Case 11
                MNReg1 = 8
            Case 12
                MNReg1 = 8
            Case 13
                MNReg1 = 9
            Case 14
                MNReg1 = 9
            Case 15
                MNReg1 = 10
            Case 16
                MNReg1 = 11
        End Select

        MNReg = MNReg1

        SRegion = MNReg

    End Function

    ''' <summary>
    ''' Reads the same file and cell as SRegion but returns the raw cell value, with no neighbour
    ''' fallback or remapping, and also stores it in the non-local Grossregion.
    ''' </summary>
    Public Function GRegion(datadirX As String, ByVal lakox1 As Single, ByVal lakoy1 As Single) As Short

        Static Grossreg1(71) As Short

        Dim lci As Object
        Dim lcj As Object
        Dim fnr As Object
        Grossregion = 1

        lcj = 45 - Int((lakoy1 - 75) / 5)
        lci = Int((lakox1 - 480) / 5)

        fnr = FreeFile()
        FileOpen(fnr, datadirX & "SRegRast.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 144)
        FileGet(fnr, Grossreg1, lcj)

        FileClose(fnr)

        Grossregion = Grossreg1(lci)
        GRegion = Grossregion


    End Function

End Module
