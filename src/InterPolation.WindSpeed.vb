' Estimates twelve monthly wind-speed values for the current location from nearby station records,
' storing them in ffi(0..11), their annual mean in ffi(12) and the number of stations used in
' NStatFFFlag. FFInterPolGeo reads a monthly-value table chosen by Period_Adaption and a station
' table. It widens a latitude/longitude search box step by step until enough stations fall inside
' a distance limit, keeps up to the six nearest, and blends their monthly values with
' inverse-distance weights after swapping each station's terrain offset for the local one. If no
' station turns up while Period_Adaption is 0, it retries once on the other table and restores
' Period_Adaption afterwards. When nothing usable is found or an exception occurs, all thirteen
' values become -999 and zonalmean_ff is called.
Imports mnd_70.globaldefinitions

Partial Public Module InterPolation


    ''' <summary>
    ''' Control runs through labelled stages. Each search stage sets favv, the distance limit in the
    ''' units of distanz, and a box; VKS measures the stations and a Select Case escalates; VKB4
    ''' selects and weights. KL8 and KB8 are the exits for a single station and for no station.
    ''' </summary>
    Friend Sub FFInterPolGeo()

        Dim distanz, ffgeo As Single
        Dim reloadneeded As Boolean
        Dim NumberStat, i, j, struct, lage, m, m2, west, south, north, east, nvalid As Short
        Dim lat0102, lon0102, cos_lat0102, cos_latrad, cos_lon0102, cos_lonrad, vvm, sin_lonrad, sin_lon0102, sin_latrad, sin_lat0102, cy1, mp, favv As Single
        Dim lage2(6) As Short
        Dim rowIdx As Integer
        Dim code(120) As String
        Dim lat(120) As Single
        Dim alt(120) As Short
        Dim distance(120) As Single
        Dim lon(120) As Single
        Dim code2(120) As String
        Dim distance2(6), lat2(6) As Single
        Dim alt2(120) As Short
        Dim lon2(6), wmostat2(6) As Single
        Dim mf As Single
        Dim monate(5) As Single
        Dim weight_sum, ni As Single
        Dim filter2, sorted2 As String
        Dim FindRow(), FindRow2() As DataRow
        Dim sqlcmd As String
        Dim dlt, ma As Single
        Dim month As Short
        ' Indexed by GetLageF results, so those must be 0 to 3; any other index raises an
        ' exception, which the Catch turns into all -999.
        Dim terrainOffset(3) As Single
        terrainOffset(0) = -1
        terrainOffset(1) = 0
        terrainOffset(2) = 1
        terrainOffset(3) = 3
        Try
            reloadneeded = False
            Dim myTable As DataTable
            Dim myTable2 As DataTable
            Dim filterExpr As Object
' Reached again only after Period_Adaption is switched from 0 to 1, so the search restarts from
' the smallest box on the other table.
Reload:
            If Period_Adaption = 1 Then
                sqlcmd = "SELECT * FROM mn80xt_ff_0019"
            ElseIf Period_Adaption = 0 Then
                sqlcmd = "SELECT * FROM mn80xt_ff_6190"
            Else : sqlcmd = "SELECT * FROM mn80xt_ff_0019"
            End If

            myTable = dbHelper.GetDataTable(sqlcmd, "data")
            sqlcmd = "SELECT * FROM mn80xt_stations"
            myTable2 = dbHelper.GetDataTable(sqlcmd, "stations")

            ' ffi(12) accumulates the annual sum, reset here so that a reload starts from zero.
            ffi(12) = 0
            favv = 200
            ' The bounds are Short, so they round to whole degrees and the filter text holds only
            ' integers.
            south = latitude - 2 : north = latitude + 2
            ' The longitude half-width grows as 1/cos(latitude) to cover similar ground east-west,
            ' e.g. 2/0.5 = 4 degrees at 60°; near the poles it is capped at 179, spanning almost
            ' all longitudes.
            If Math.Cos(latrad) > 0.01 Then
                dlt = Math.Round(2 / Math.Cos(latrad))
                If dlt > 179 Then dlt = 179
            Else
                dlt = 179
            End If
            west = longitude - dlt : east = longitude + dlt
            ' Example: longitude 179 and dlt 3 give west 176 and east 182, which wraps to -178;
            ' west is then greater than east, so the filter uses OR to take both sides of the 180°
            ' meridian.
            If east > 180 Then east = east - 360
            If west < -180 Then west = west + 360
            If west > east Then filterExpr = "lat > " & south & " and lat < " & north & " and (lon > " & west & " or lon < " & east & ")" Else filterExpr = "lat > " & south & " and lat < " & north & " and lon > " & west & " and lon < " & east
            filter2 = filterExpr
            sorted2 = "wmonr DESC"
            ' Rows come back sorted by wmonr descending; this is the station order used later
            ' unless more than five stations are kept.
            FindRow2 = myTable.Select(filter2, sorted2, DataViewRowState.CurrentRows)
            ' More than ten rows are measured at once with limit 200; two to ten rows try a ±3 box
            ' with limit 300; zero or one row skips straight to ±5.
            If FindRow2.Length > 1 Then
                If FindRow2.Length > 10 Then GoTo VKS
                favv = 300
                south = latitude - 3 : north = latitude + 3
                If Math.Cos(latrad) > 0.01 Then
                    dlt = Math.Round(3 / Math.Cos(latrad))
                    If dlt > 179 Then dlt = 179
                Else
                    dlt = 179
                End If
                west = longitude - dlt : east = longitude + dlt
                If east > 180 Then east = east - 360
                If west < -180 Then west = west + 360
                If west > east Then filterExpr = "lat > " & south & " and lat < " & north & " and (lon > " & west & " or lon < " & east & ")" Else filterExpr = "lat > " & south & " and lat < " & north & " and lon > " & west & " and lon < " & east
                filter2 = filterExpr
                sorted2 = "wmonr DESC"
                FindRow2 = myTable.Select(filter2, sorted2, DataViewRowState.CurrentRows)
                If FindRow2.Length > 10 Then GoTo VKS
            End If

' Later stages widen both box and limit: ±5/500, ±10/1000, then ±20 and ±30 in latitude with
' limits 2000 and 3000. Any box holding more than ten rows is measured immediately.
VL5:
            favv = 500
            south = latitude - 5 : north = latitude + 5
            If Math.Cos(latrad) > 0.01 Then
                dlt = Math.Round(5 / Math.Cos(latrad))
                If dlt > 179 Then dlt = 179
            Else
                dlt = 179
            End If
            west = longitude - dlt : east = longitude + dlt
            If east > 180 Then east = east - 360
            If west < -180 Then west = west + 360
            If west > east Then filterExpr = "lat > " & south & " and lat < " & north & " and (lon > " & west & " or lon < " & east & ")" Else filterExpr = "lat > " & south & " and lat < " & north & " and lon > " & west & " and lon < " & east
            filter2 = filterExpr
            sorted2 = "wmonr DESC"
            FindRow2 = myTable.Select(filter2, sorted2, DataViewRowState.CurrentRows)
            If FindRow2.Length > 10 Then GoTo VKS

VKB1:
            favv = 1000
            south = latitude - 10 : north = latitude + 10
            If Math.Cos(latrad) > 0.01 Then
                dlt = Math.Round(10 / Math.Cos(latrad))
                If dlt > 179 Then dlt = 179
            Else
                dlt = 179
            End If
            west = longitude - dlt : east = longitude + dlt
            If east > 180 Then east = east - 360
            If west < -180 Then west = west + 360
            If west > east Then filterExpr = "lat > " & south & " and lat < " & north & " and (lon > " & west & " or lon < " & east & ")" Else filterExpr = "lat > " & south & " and lat < " & north & " and lon > " & west & " and lon < " & east
            filter2 = filterExpr
            sorted2 = "wmonr DESC"
            FindRow2 = myTable.Select(filter2, sorted2, DataViewRowState.CurrentRows)
            If FindRow2.Length > 10 Then GoTo VKS

VKB2:
            favv = 2000
            south = latitude - 20 : north = latitude + 20
            If Math.Cos(latrad) > 0.01 Then
                dlt = Math.Round(10 / Math.Cos(latrad))
                If dlt > 179 Then dlt = 179
            Else
                dlt = 179
            End If
            west = longitude - dlt : east = longitude + dlt
            If east > 180 Then east = east - 360
            If west < -180 Then west = west + 360
            If west > east Then filterExpr = "lat > " & south & " and lat < " & north & " and (lon > " & west & " or lon < " & east & ")" Else filterExpr = "lat > " & south & " and lat < " & north & " and lon > " & west & " and lon < " & east
            filter2 = filterExpr
            sorted2 = "wmonr DESC"
            FindRow2 = myTable.Select(filter2, sorted2, DataViewRowState.CurrentRows)
            If FindRow2.Length > 10 Then GoTo VKS

' The widest box is measured whatever its row count.
VKB3:
            favv = 3000
            south = latitude - 30 : north = latitude + 30
            If Math.Cos(latrad) > 0.01 Then
                dlt = Math.Round(10 / Math.Cos(latrad))
                If dlt > 179 Then dlt = 179
            Else
                dlt = 179
            End If
            west = longitude - dlt : east = longitude + dlt
            If east > 180 Then east = east - 360
            If west < -180 Then west = west + 360
            If west > east Then filterExpr = "lat > " & south & " and lat < " & north & " and (lon > " & west & " or lon < " & east & ")" Else filterExpr = "lat > " & south & " and lat < " & north & " and lon > " & west & " and lon < " & east
            filter2 = filterExpr
            sorted2 = "wmonr DESC"
            FindRow2 = myTable.Select(filter2, sorted2, DataViewRowState.CurrentRows)

VKS:
            NumberStat = 0
            If FindRow2.Length > 0 Then
                rowIdx = -1
                Do Until rowIdx = FindRow2.Length - 1
                    rowIdx = rowIdx + 1
                    ' The default distanz = favv means a row with a null in column 4 fails both
                    ' the <= 1 and the < favv tests and is skipped.
                    distanz = favv
                    If Not IsDBNull(FindRow2(rowIdx)(4)) Then
                        lat0102 = DGTORD * FindRow2(rowIdx)("lat")
                        lon0102 = DGTORD * FindRow2(rowIdx)("lon")
                        sin_lon0102 = Math.Sin(lon0102)
                        cos_lon0102 = Math.Cos(lon0102)
                        sin_lonrad = Math.Sin(lonrad)
                        cos_lonrad = Math.Cos(lonrad)
                        sin_lat0102 = Math.Sin(lat0102)
                        cos_lat0102 = Math.Cos(lat0102)
                        sin_latrad = Math.Sin(latrad)
                        cos_latrad = Math.Cos(latrad)
                        ' vvm is the chord between the two points as unit vectors (cos lat·sin
                        ' lon, cos lat·cos lon, sin lat); 2·asin(chord/2) turns it into the
                        ' central angle in radians.
                        vvm = Math.Sqrt((cos_lat0102 * sin_lon0102 - cos_latrad * sin_lonrad) ^ 2 + (cos_lat0102 * cos_lon0102 - cos_latrad * cos_lonrad) ^ 2 + (sin_lat0102 - sin_latrad) ^ 2)
                        cy1 = 2 * Math.Asin(vvm / 2)
                        If cy1 < 0 Then cy1 = -cy1
                        If cy1 > Math.PI / 2 Then cy1 = cy1 - Math.PI / 2
                        ' ma penalises latitude difference: with DGTORD/RDTODG as degree-radian
                        ' factors, stations 1° apart in latitude near the equator get ma ≈ 1 +
                        ' 0.3·1·1 = 1.3, while a purely east-west offset keeps ma = 1.
                        ma = 1 + 0.3 * Math.Abs(latrad - lat0102) * RDTODG * (1 + (sin_lat0102 + sin_latrad) / 2)
                        ' Angle × 6378 gives km on the sphere, and the altitude difference is
                        ' added scaled by 0.3. Example: 1° east at the equator and equal altitude
                        ' gives 0.01745·6378 ≈ 111; the same offset northward gives about 1.3·111
                        ' ≈ 145.
                        distanz = ma * Math.Sqrt((cy1 * 6378) ^ 2 + (0.3 * (FindRow2(rowIdx)("alt") - altitude)) ^ 2)
                        ' ff3 serves only as a validity screen, with values at or below -990
                        ' treated as missing. When ffgeo is not set here it keeps the previous
                        ' row's value, but such a row has distanz >= favv and fails both tests
                        ' below.
                        If distanz < favv Then ffgeo = FindRow2(rowIdx)("ff3")
                    End If
                    ' A station within 1 unit is used alone, and KL8 copies its monthly values
                    ' unchanged.
                    If distanz <= 1 And ffgeo > -990 Then
                        'wäre , nah, wird weiter weg, Probleme mit Anschluss
                        code2(0) = FindRow2(rowIdx)("wmonr")
                        distance2(0) = distanz
                        lat2(0) = FindRow2(rowIdx)("lat")
                        alt2(0) = FindRow2(rowIdx)("alt")
                        lon2(0) = FindRow2(rowIdx)("lon")
                        NumberStat = 1
                        GoTo KL8
                    ElseIf distanz < favv And ffgeo > -990 Then
                        ' The arrays start with 121 slots and grow one slot at a time beyond that.
                        If NumberStat > UBound(code) Then ReDim Preserve code(NumberStat), lat(NumberStat), alt(NumberStat), distance(NumberStat), lon(NumberStat), alt2(NumberStat)
                        NumberStat = NumberStat + 1
                        code(NumberStat - 1) = FindRow2(rowIdx)("wmonr")
                        distance(NumberStat - 1) = distanz
                        lat(NumberStat - 1) = FindRow2(rowIdx)("lat")
                        alt(NumberStat - 1) = FindRow2(rowIdx)("alt")
                        lon(NumberStat - 1) = FindRow2(rowIdx)("lon")
                    End If
                Loop
            End If

            ' Fewer than three stations widens the search: limit 200 or 300 goes to 500, and 500
            ' goes to 1000. From 1000 on, one or two stations are accepted. With none found,
            ' Period_Adaption 0 switches tables and restarts, otherwise the box widens, and at
            ' 3000 the search ends at KB8.
            If NumberStat < 3 Then
                Select Case favv
                    Case 200 To 300
                        GoTo VL5
                    Case 500
                        GoTo VKB1
                    Case 1000
                        If NumberStat = 0 Then
                            ' reloadneeded makes sure Period_Adaption returns to 0 on exit; on the
                            ' second pass it is already 1, so a reload happens at most once.
                            If Period_Adaption = 0 Then
                                Period_Adaption = 1
                                reloadneeded = True
                                GoTo Reload
                            Else
                                GoTo VKB2
                            End If
                        Else : GoTo VKB4
                        End If
                    Case 2000
                        If NumberStat = 0 Then
                            If Period_Adaption = 0 Then
                                Period_Adaption = 1
                                reloadneeded = True
                                GoTo Reload
                            Else
                                GoTo VKB3
                            End If
                        Else : GoTo VKB4
                        End If
                    Case 3000
                        If NumberStat = 0 Then
                            If Period_Adaption = 0 Then
                                Period_Adaption = 1
                                reloadneeded = True
                                GoTo Reload
                            Else
                                GoTo KB8
                            End If
                        Else : GoTo VKB4
                        End If
                End Select
            End If

VKB4:

            ' Sorting distances with codes as paired items leaves codeOrdered nearest-first; only
            ' the first six are kept.
            If NumberStat > 5 Then
                Dim distanceOrdered(NumberStat - 1) As Single
                Dim codeOrdered(NumberStat - 1) As String
                Dim codeIdx As Short
                Array.Copy(distance, distanceOrdered, NumberStat)
                Array.Copy(code, codeOrdered, NumberStat)
                Array.Sort(distanceOrdered, codeOrdered)
                For i = 0 To NumberStat - 1
                    ' Altitude is found by code in the unsorted arrays; if a code repeats, IndexOf
                    ' returns its first position.
                    codeIdx = Array.IndexOf(code, codeOrdered(i))
                    alt2(i) = alt(codeIdx)
                Next
                If NumberStat > 6 Then NumberStat = 6
                Array.Copy(distanceOrdered, distance2, NumberStat)
                Array.Copy(codeOrdered, code2, NumberStat)
            ElseIf NumberStat > 0 Then
                ' With one to five stations the wmonr DESC order is kept, so index 0 is not
                ' necessarily the nearest.
                Array.Copy(distance, distance2, NumberStat)
                Array.Copy(code, code2, NumberStat)
                Array.Copy(alt, alt2, NumberStat)
            End If
            ' Each station's Lokaldb value goes into wmostat2 for GetLageF; a station missing from
            ' the station table keeps 0.
            For i = 0 To NumberStat - 1
                filter2 = "wmonr =" & code2(i)
                sorted2 = "wmonr DESC"
                FindRow = myTable2.Select(filter2, sorted2, DataViewRowState.CurrentRows)
                If FindRow.Length > 0 Then wmostat2(i) = FindRow(0)("Lokaldb")
            Next

            ' lage picks the terrain offset added to the local result.
            lage = GetLageF(lokal, altitude)

            For month = 0 To 11
                m = 0
                ni = 0
                For j = 0 To NumberStat - 1
                    ' Values at or below -100 count as missing and receive no weight.
                    monate(j) = -999
                    lage2(j) = GetLageF(wmostat2(j), alt2(j))
                    filter2 = "wmonr = " & code2(j)
                    sorted2 = "wmonr DESC"
                    FindRow = myTable.Select(filter2, sorted2, DataViewRowState.CurrentRows)
                    If FindRow.Length > 0 Then
                        monate(j) = FindRow(0)("ff" & month + 1)
                    Else : monate(j) = -999
                    End If
                    ' mp = distance/limit lies between 0 and 1 for each accepted station. The
                    ' weight (1-mp)²/mp² is 16 at mp 0.2, 1 at 0.5 and 0.0625 at 0.8, and reaches
                    ' 0 at the limit. ni sums the weights of the valid values.
                    mp = distance2(j) / favv
                    If monate(j) > -100 And mp > 0 Then
                        ni = ni + (1 - mp) ^ 2 / mp ^ 2
                    End If
                Next j
                mf = 10000
                For i = 0 To NumberStat - 1
                    If distance2(i) > 0 And distance2(i) < mf Then mf = distance2(i)
                Next

                weight_sum = 0
                m2 = 0
                For i = 0 To NumberStat - 1
                    mp = distance2(i) / favv
                    If monate(i) > -100 And mp > 0 Then
                        ' Removing the station's own terrain offset normalises its value, unless
                        ' the result would be 0.5 or less; in that case the raw value is used.
                        If monate(i) - terrainOffset(lage2(i)) > 0.5 Then
                            weight_sum = weight_sum + (monate(i) - terrainOffset(lage2(i))) * ((1 - mp) ^ 2 / mp ^ 2)
                        Else
                            weight_sum = weight_sum + monate(i) * ((1 - mp) ^ 2 / mp ^ 2)
                        End If
                    End If
                Next
                ' A first station closer than 1 unit with a value above -80 is used directly, plus
                ' the local offset.
                If distance2(0) < 1 And monate(0) > -80 Then
                    ffgeo = monate(0) + terrainOffset(lage)
                    If (terrainOffset(lage)) < 0 And ffgeo < 0.5 Then ffgeo = 0.5
                ElseIf ni > 0 Then
                    ' Example: values 4 and 6 at mp 0.2 and 0.5, both with offset 0, give
                    ' (4·16+6·1)/17 ≈ 4.12. A local offset of -1 makes it 3.12, stored as 3.1.
                    ffgeo = weight_sum / ni + terrainOffset(lage)
                    ' The 0.5 floor applies only when the local offset lowers the value.
                    If (terrainOffset(lage)) < 0 And ffgeo < 0.5 Then ffgeo = 0.5
                Else
                    ffgeo = -999
                End If
                ' Rounded to one decimal; -999 passes through unchanged.
                ffi(month) = Math.Round(ffgeo, 1)
                struct = NumberStat
                ' The annual mean counts valid months only, and becomes -999 if there are none.
                If ffi(month) > -990 Then ffi(12) = ffi(12) + ffi(month) : nvalid = nvalid + 1
            Next
            If nvalid > 0 Then ffi(12) = ffi(12) / nvalid Else ffi(12) = -999
            ' Reports how many stations were blended, at most six.
            NStatFFFlag = NumberStat


            ' Undoes the table switch made for the reload before the normal return.
            If reloadneeded = True Then Period_Adaption = 0


            Return

KL8:        'Auto erweiterung, bei wind. 1 Station
            ' Single-station path: each month is that station's value, with -999 when its row is
            ' missing.
            For month = 0 To 11
                filter2 = "wmonr = " & code2(0)
                sorted2 = "wmonr DESC"
                FindRow = myTable.Select(filter2, sorted2, DataViewRowState.CurrentRows)
                If FindRow.Length > 0 Then
                    ffgeo = FindRow(0)("ff" & month + 1)
                Else : ffgeo = -999
                End If
                ffi(month) = Math.Round(ffgeo, 1)
                If ffi(month) > -990 Then ffi(12) = ffi(12) + ffi(month) : nvalid = nvalid + 1
            Next
            If nvalid > 0 Then ffi(12) = ffi(12) / nvalid Else ffi(12) = -999
            ' 99 marks a result taken from one very close station.
            NStatFFFlag = 99

        Catch ex As Exception
            Dim vs As String = ex.Message
            ' On any exception all thirteen values become -999, the count is 0 and zonalmean_ff is
            ' called.
            For month = 0 To 12
                ffi(month) = -999
            Next

            NStatFFFlag = 0
            zonalmean_ff()

        End Try

        ' Reached after KL8 and after the Catch, so the table switch is undone on those paths too.
        If reloadneeded = True Then Period_Adaption = 0

        Return

' Reached only from the ±30 stage with no stations, once the table switch has already been tried.
KB8:    'Auto erweiterung wenn 0 Stationen
        For month = 0 To 12
            ffi(month) = -999
        Next

        NStatFFFlag = 0
        zonalmean_ff()

        If reloadneeded = True Then Period_Adaption = 0

    End Sub

End Module
