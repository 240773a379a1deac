' Fills slots 0 to 12 of rdi with monthly rd values for the point held in module state (latitude,
' longitude, latrad, lonrad, altitude), using stations from the mn80xt_rd table. The table is read
' once and filtered in memory to latitude/longitude boxes that widen in stages from a 200 to a
' 3000 search radius until enough rows or candidates turn up. Each station gets a great-circle
' distance stretched by latitude and altitude differences. A station within 1 of the point
' supplies every month directly; otherwise up to six stations are blended by inverse-distance
' weights. NStatRDFlag records the outcome, and when no station is found the work falls back to
' zonalmean_rd.
Imports System
Imports System.io
Imports MN8.Shared.DataLayer
Imports MN8.Shared
Imports System.Math
Imports System.xml

Partial Module InterPolation

    ''' <summary>
    ''' Expects latitude, longitude, latrad, lonrad, altitude and rri to be set before the call;
    ''' results go only to rdi and NStatRDFlag.
    ''' </summary>
    Friend Sub RDInterPolGeo()

        Dim nStations As Short
        Dim i As Short
        Dim j As Short
        Dim stationsUsed As Short
        Dim validCount As Short
        Dim usedCount As Short
        Dim lonMin As Short
        Dim latMin As Short
        Dim latMax As Short
        Dim lonMax As Short
        Dim stationLatRad As Single
        Dim stationLonRad As Single
        Dim cosStationLat As Single
        Dim cosLat As Single
        Dim cosStationLon As Single
        Dim cosLon As Single
        Dim chord As Single
        Dim sinLon As Single
        Dim sinStationLon As Single
        Dim sinLat As Single
        Dim sinStationLat As Single
        Dim angle As Single
        Dim relDist As Single
        Dim searchRadius As Single
        Dim rowIndex As Integer
        Dim stationFlags(120) As Short
        Dim candIds(120) As String
        Dim candLats(120) As Single
        Dim candAlts(120) As Short
        Dim candDists(120) As Single
        Dim candLons(120) As Single
        Dim selIds(120) As String
        ' Distances, latitudes and longitudes of the selection hold seven entries and rdValues
        ' six, while the selected count is capped at six before the month loop indexes them.
        Dim selDists(6) As Single
        Dim selLats(6) As Single
        Dim selAlts(120) As Short
        Dim selLons(6) As Single
        Dim minDist As Single
        Dim rdValues(5) As Single
        Dim weightedSum As Single
        Dim weightSum As Single
        Dim filterText As String
        Dim sortOrder As String
        Dim idRows() As DataRow
        Dim rows() As DataRow
        Dim sql As String
        Dim lonSpan As Single
        Dim latFactor As Single
        Dim monthIdx As Short
        Dim dist As Single
        Dim rdValue As Single

        Try
            sql = "SELECT * FROM mn80xt_rd"
            ' Every later Select runs against this one in-memory table, so the database is queried
            ' once per call.
            Dim dt As DataTable = dbHelper.GetDataTable(sql, "data")

            ' Slot 12 is reset because each month's value is added into it below.
            rdi(12) = 0.0

            searchRadius = 200
            '*** first check if base grid point is available             
            latMin = CShort(latitude - 2)
            latMax = CShort(latitude + 2)
            ' The longitude half-width grows as 1/cos(latitude) so the box covers similar ground.
            ' At latitude 60 the cosine is 0.5, so a 2 degree latitude band gives 2/0.5 = 4
            ' degrees of longitude. Near the poles, or once the quotient passes 179, the span is
            ' clamped to 179.
            If Cos(latrad) > 0.01 Then
                lonSpan = CSng(Round(2.0 / Cos(latrad), 0))
                If (lonSpan > 179.0) Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            ' Bounds past the dateline are wrapped. At longitude 178 with span 4, lonMax is 182,
            ' which becomes -178, and lonMin stays 174.
            lonMin = CShort(longitude - lonSpan)
            lonMax = CShort(longitude + lonSpan)
            If lonMax > 180 Then lonMax = CShort(lonMax - 360)
            If lonMin < -180 Then lonMin = CShort(lonMin + 360)

            ' After wrapping, lonMin > lonMax means the box straddles ±180, so the two longitude
            ' tests are joined by OR instead of AND (lon > 174 or lon < -178).
            If (lonMin > lonMax) Then
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and (lon > " & CStr(lonMin) & " or lon < " & CStr(lonMax) & ")"
            Else
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and lon > " & CStr(lonMin) & " and lon < " & CStr(lonMax)
            End If
            sortOrder = "wmonr DESC"
            ' The filter bounds are exclusive and CShort rounds. Latitude 47.6 gives latMin =
            ' CShort(45.6) = 46 and latMax = 50, so only rows with lat strictly between them
            ' qualify.
            rows = dt.[Select](filterText, sortOrder, DataViewRowState.CurrentRows)
            ' At most one row skips the 300 stage and goes straight to 500. More than ten rows go
            ' to evaluation at radius 200. Two to ten rows widen to 300.
            If Not (rows.Length > 1) Then GoTo label500
            If rows.Length > 10 Then GoTo labelEval200

label300:
            searchRadius = 300
            latMin = CShort(latitude - 3)
            latMax = CShort(latitude + 3)
            If Cos(latrad) > 0.01 Then
                lonSpan = CSng(Round(3.0 / Cos(latrad), 0))
                If (lonSpan > 179.0) Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            lonMin = CShort(longitude - lonSpan)
            lonMax = CShort(longitude + lonSpan)
            If lonMax > 180 Then lonMax = CShort(lonMax - 360)
            If lonMin < -180 Then lonMin = CShort(lonMin + 360)
            If (lonMin > lonMax) Then
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and (lon > " & CStr(lonMin) & " or lon < " & CStr(lonMax) & ")"
            Else
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and lon > " & CStr(lonMin) & " and lon < " & CStr(lonMax)
            End If
            sortOrder = "wmonr DESC"
            rows = dt.[Select](filterText, sortOrder, DataViewRowState.CurrentRows)
            ' Each wider stage repeats the box search with larger degree offsets. It jumps to
            ' evaluation above ten rows, otherwise it falls through to the next stage.
            If rows.Length > 10 Then GoTo labelEval300

label500:
            '*** Base points at 500 km distance
            searchRadius = 500
            latMin = CShort(latitude - 5)
            latMax = CShort(latitude + 5)
            If Cos(latrad) > 0.01 Then
                lonSpan = CSng(Round(5.0 / Cos(latrad), 0))
                If (lonSpan > 179.0) Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            lonMin = CShort(longitude - lonSpan)
            lonMax = CShort(longitude + lonSpan)
            If lonMax > 180 Then lonMax = CShort(lonMax - 360)
            If lonMin < -180 Then lonMin = CShort(lonMin + 360)
            If (lonMin > lonMax) Then
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and (lon > " & CStr(lonMin) & " or lon < " & CStr(lonMax) & ")"
            Else
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and lon > " & CStr(lonMin) & " and lon < " & CStr(lonMax)
            End If
            sortOrder = "wmonr DESC"
            rows = dt.[Select](filterText, sortOrder, DataViewRowState.CurrentRows)
            If rows.Length > 10 Then GoTo labelEval500

label1000:
            '*** Base points at 1000 km distance
            searchRadius = 1000
            latMin = CShort(latitude - 10)
            latMax = CShort(latitude + 10)
            If Cos(latrad) > 0.01 Then
                lonSpan = CSng(Round(10.0 / Cos(latrad), 0))
                If (lonSpan > 179.0) Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            lonMin = CShort(longitude - lonSpan)
            lonMax = CShort(longitude + lonSpan)
            If lonMax > 180 Then lonMax = CShort(lonMax - 360)
            If lonMin < -180 Then lonMin = CShort(lonMin + 360)
            If (lonMin > lonMax) Then
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and (lon > " & CStr(lonMin) & " or lon < " & CStr(lonMax) & ")"
            Else
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and lon > " & CStr(lonMin) & " and lon < " & CStr(lonMax)
            End If
            sortOrder = "wmonr DESC"
            rows = dt.[Select](filterText, sortOrder, DataViewRowState.CurrentRows)
            If rows.Length > 10 Then GoTo labelEval1000

            '*** Base points at 2000 km distance
label2000:
            searchRadius = 2000
            latMin = CShort(latitude - 20)
            latMax = CShort(latitude + 20)
            If Cos(latrad) > 0.01 Then
                lonSpan = CSng(Round(20.0 / Cos(latrad), 0))
                If (lonSpan > 179.0) Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            lonMin = CShort(longitude - lonSpan)
            lonMax = CShort(longitude + lonSpan)
            If lonMax > 180 Then lonMax = CShort(lonMax - 360)
            If lonMin < -180 Then lonMin = CShort(lonMin + 360)
            If (lonMin > lonMax) Then
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and (lon > " & CStr(lonMin) & " or lon < " & CStr(lonMax) & ")"
            Else
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and lon > " & CStr(lonMin) & " and lon < " & CStr(lonMax)
            End If
            sortOrder = "wmonr DESC"
            rows = dt.[Select](filterText, sortOrder, DataViewRowState.CurrentRows)
            If rows.Length > 10 Then GoTo labelEval2000

            '*** Base points at 3000 km distance
label3000:
            searchRadius = 3000
            latMin = CShort(latitude - 30)
            latMax = CShort(latitude + 30)
            If Cos(latrad) > 0.01 Then
                lonSpan = CSng(Round(30.0 / Cos(latrad), 0))
                If (lonSpan > 179.0) Then lonSpan = 179
            Else
                lonSpan = 179
            End If
            lonMin = CShort(longitude - lonSpan)
            lonMax = CShort(longitude + lonSpan)
            If lonMax > 180 Then lonMax = CShort(lonMax - 360)
            If lonMin < -180 Then lonMin = CShort(lonMin + 360)
            If (lonMin > lonMax) Then
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and (lon > " & CStr(lonMin) & " or lon < " & CStr(lonMax) & ")"
            Else
                filterText = "lat > " & CStr(latMin) & " and lat < " & CStr(latMax) & " and lon > " & CStr(lonMin) & " and lon < " & CStr(lonMax)
            End If
            sortOrder = "wmonr DESC"
            ' The 3000 stage evaluates whatever it finds, even no rows at all.
            rows = dt.[Select](filterText, sortOrder, DataViewRowState.CurrentRows)

' All evaluation labels lead to the same code. searchRadius keeps the value of the stage that
' jumped here, and that value decides both the candidate cutoff and the weights.
labelEval2000:
labelEval1000:
labelEval500:
labelEval300:
labelEval200:

            nStations = 0
            If rows.Length > 0 Then
                rowIndex = -1
                Do Until rowIndex = rows.Length - 1
                    rowIndex = rowIndex + 1

                    ' Rows whose fifth column is null are marked -999, so neither test below
                    ' accepts them.
                    If Not IsDBNull(rows(rowIndex)(4)) Then

                        '*** Check radius of selected station
                        '*** latitude first
                        stationLatRad = DGTORD * CSng(rows(rowIndex)("lat"))
                        stationLonRad = DGTORD * CSng(rows(rowIndex)("lon"))
                        sinStationLon = Sin(stationLonRad)
                        cosStationLon = Cos(stationLonRad)
                        sinLon = Sin(lonrad)
                        cosLon = Cos(lonrad)
                        sinStationLat = Sin(stationLatRad)
                        cosStationLat = Cos(stationLatRad)
                        sinLat = Sin(latrad)
                        cosLat = Cos(latrad)


                        ' chord is the straight-line distance between the two points as unit
                        ' vectors, and 2·asin(chord/2) turns it into the central angle in radians.
                        ' Identical points give chord 0 and angle 0.
                        chord = Sqrt((cosStationLat * sinStationLon - cosLat * sinLon) ^ 2 + (cosStationLat * cosStationLon - cosLat * cosLon) ^ 2 + (sinStationLat - sinLat) ^ 2)
                        angle = 2.0 * Asin(chord / 2)
                        If (angle < 0) Then angle = -angle
                        If (angle > 1.5707963267948966) Then angle = CSng(angle - 1.5707963267948966)

                        ' latFactor adds 0.3 per unit of latitude difference (scaled by RDTODG).
                        ' That term is multiplied by 1 plus the mean sine of both latitudes: 2
                        ' when both are at 90 north, 1 at the equator, near 0 near the south pole.
                        latFactor = CSng(1.0 + 0.3 * Abs((latrad - stationLatRad)) * RDTODG * (1 + (sinStationLat + sinLat) / 2))

                        '*** If check is positive, interpolate in height direction
                        dist = latFactor * Sqrt((angle * 6378) ^ 2 + (0.3 * (rows(rowIndex)("alt") - altitude)) ^ 2)
                        ' dist combines the surface distance (angle times 6378) with 0.3 times the
                        ' altitude difference, then stretches it by latFactor. rd3 serves here
                        ' only as a validity screen; the monthly values are read again later.
                        ' Outside the radius rdValue keeps the previous row's value, but both
                        ' tests below still reject that row.
                        If (dist < searchRadius) Then rdValue = CSng(rows(rowIndex)("rd3"))

                    Else
                        rdValue = -999
                    End If

                    ' A valid station within 1 of the point ends the search and supplies all
                    ' twelve months by itself.
                    If ((dist <= 1.0) And (rdValue > -990)) Then

                        '*** Individual radius only one member is in
                        selIds(0) = CStr(rows(rowIndex)("wmonr"))
                        selDists(0) = dist
                        selLats(0) = CSng(rows(rowIndex)("lat"))
                        selAlts(0) = CShort(rows(rowIndex)("alt"))
                        selLons(0) = CSng(rows(rowIndex)("lon"))
                        nStations = 1
                        GoTo label8000
                    End If

                    ' Values at or below -990 are treated as missing, so only valid stations
                    ' inside the current radius become candidates.
                    If ((dist < searchRadius) And (rdValue > -990)) Then
                        ' The candidate arrays hold 121 entries and grow beyond that.
                        If nStations > UBound(candIds) Then ReDim Preserve candIds(nStations), candDists(nStations), candLats(nStations), candAlts(nStations), candLons(nStations), selAlts(nStations)
                        nStations = CShort(nStations + 1)
                        candIds(nStations - 1) = CStr(rows(rowIndex)("wmonr"))
                        candDists(nStations - 1) = dist
                        candLats(nStations - 1) = CSng(rows(rowIndex)("lat"))
                        candAlts(nStations - 1) = CShort(rows(rowIndex)("alt"))
                        candLons(nStations - 1) = CSng(rows(rowIndex)("lon"))
                    End If

                Loop
            End If


            '*** Check if no real point found
            If nStations = 0 Then
                ' With no candidate, the search restarts at the next wider stage. At 3000 it gives
                ' up and goes to the all-missing path.
                Select Case searchRadius

                    Case 200 To 300
                        GoTo label500
                    Case 500
                        GoTo label1000
                    Case 1000
                        GoTo label2000
                    Case 2000
                        GoTo label3000
                    Case 3000
                        GoTo label9000
                End Select
            End If

            '*** Check if too less points
            If nStations < 3 Then
                ' Fewer than three candidates force a wider search only at radius 200 or 300. From
                ' 500 upward, one or two stations are accepted.
                Select Case searchRadius
                    Case 200
                        GoTo label300
                    Case 300
                        GoTo label500
                End Select
            End If

            '*** Check if too much points
            If nStations > 5 Then

                ' The candidate distances and ids are copied and sorted together, because
                ' Array.Sort(keys, items) reorders the ids along with their distances.
                Dim sortedDists(nStations - 1) As Single
                Dim sortedIds(nStations - 1) As String
                Array.Copy(candDists, sortedDists, nStations)
                Array.Copy(candIds, sortedIds, nStations)

                Array.Sort(sortedDists, sortedIds)

                Dim candIndex As Short
                For i = 0 To nStations - 1
                    ' Altitudes are matched back by id with IndexOf, which returns the first
                    ' candidate carrying that id.
                    candIndex = CShort(Array.IndexOf(candIds, sortedIds(i)))
                    selAlts(i) = candAlts(candIndex)
                Next
                '*** restrict to 6 station, if necessary
                If (nStations > 6) Then nStations = 6

                ' After sorting, the first six entries are the six nearest stations.
                Array.Copy(sortedDists, selDists, nStations)
                Array.Copy(sortedIds, selIds, nStations)

            ElseIf nStations > 0 Then
                ' With one to five candidates they are kept in table order (wmonr descending), not
                ' distance order.
                Array.Copy(candDists, selDists, nStations)
                Array.Copy(candIds, selIds, nStations)
                Array.Copy(candAlts, selAlts, nStations)
            End If

            '*** interpolation in geographic direction
            monthIdx = 0

' This block runs once per month, with monthIdx from 0 to 11.
labelMonth:

            validCount = 0
            weightSum = 0.0

            For j = 0 To nStations - 1

                '*** get the required rd value at the selected grid point
                rdValues(j) = -999
                ' wmonr is compared without quotes, so the filter relies on the id text being
                ' numeric.
                filterText = "wmonr = " & selIds(j)
                sortOrder = "wmonr DESC"
                idRows = dt.[Select](filterText, sortOrder, DataViewRowState.CurrentRows)
                If idRows.Length > 0 Then
                    ' Because + binds tighter than &, monthIdx 0 reads column "rd1" and monthIdx
                    ' 11 reads "rd12".
                    rdValues(j) = CSng(idRows(0)(("rd" & monthIdx + 1)))
                Else
                    rdValues(j) = -999.0
                End If

                '*** Individual weight is given inversely proportional to (distance%)^2
                relDist = selDists(j) / searchRadius
                ' The weight is (1 − d/R)² / (d/R)². At R = 200, a station at 100 gets weight 1
                ' and one at 50 gets weight 9. Values at or below -100 and zero distances are
                ' excluded.
                If ((rdValues(j) > -100.0) And (relDist > 0.0)) Then
                    weightSum = CSng(weightSum + (1 - relDist) ^ 2 / relDist ^ 2)
                End If

            Next

            '*** Calculate minimal border distance
            minDist = 10000.0
            For i = 0 To nStations - 1
                If (selDists(i) > 0.0) And (selDists(i) < minDist) Then minDist = selDists(i)
            Next

            '*** Calculate interpolated rd value
            weightedSum = 0.0
            usedCount = 0
            ' The same weights and exclusions as the denominator are applied, so weightedSum /
            ' weightSum is the weighted mean of the usable values.
            For i = 0 To nStations - 1
                relDist = selDists(i) / searchRadius
                If ((rdValues(i) > -100.0) And (relDist > 0.0)) Then
                    weightedSum = CSng(weightedSum + rdValues(i) * ((1 - relDist) ^ 2 / relDist ^ 2))
                End If
            Next
            ' A first selected station closer than 1 with a value above -80 is used as is, with no
            ' blending.
            If ((selDists(0) < 1) And (rdValues(0) > -80)) Then
                rdValue = rdValues(0)
            Else
                If (weightSum > 0.0) Then
                    rdValue = weightedSum / weightSum
                Else
                    ' With no usable weight, the month is marked missing.
                    rdValue = -999
                End If
            End If
            rdi(monthIdx) = CSng(Round(rdValue, 1))
            ' A zero result is replaced by 5 percent of the matching rri slot when that slot
            ' exceeds 1. For example, rri 40 gives 2.0.
            If ((rri(monthIdx) > 1) And (rdi(monthIdx) = 0.0)) Then rdi(monthIdx) = CSng(rri(monthIdx) * 0.05)

            stationsUsed = nStations
            ' Slot 12 sums the twelve months. Once any month, or the running sum, falls below
            ' -990, it becomes -999 and stays so.
            If rdi(monthIdx) < -990 Or rdi(12) < -990 Then rdi(12) = -999 Else rdi(12) += rdi(monthIdx)
            monthIdx = CShort(monthIdx + 1)
            If (monthIdx <= 11) Then GoTo labelMonth

            ' NStatRDFlag takes the selected station count, one to six.
            NStatRDFlag = nStations
            Return

label8000:
            '*** Only individual value exists, take this value for all RDs
            monthIdx = 0
            Do
                filterText = "wmonr = " & selIds(0)
                sortOrder = "wmonr DESC"
                idRows = dt.[Select](filterText, sortOrder, DataViewRowState.CurrentRows)
                If idRows.Length > 0 Then
                    rdValue = CSng(idRows(0)(("rd" & monthIdx + 1)))
                Else
                    rdValue = -999
                End If

                rdi(monthIdx) = CSng(Round(rdValue, 1))
                If rdi(monthIdx) < -990 Or rdi(12) < -990 Then rdi(12) = -999 Else rdi(12) += rdi(monthIdx)
                monthIdx = CShort(monthIdx + 1)
            Loop While (monthIdx <= 11)

            ' 99 distinguishes the single-station path from a count of interpolating stations.
            NStatRDFlag = 99
            Return

        Catch ex As Exception
            Dim errorText As String
            errorText = (ex.Message)
            ' On any exception, slots 0 to 12 are set to -999 and the flag to 0 before
            ' zonalmean_rd is called.
            For monthIdx = 0 To 12
                rdi(monthIdx) = -999.0
            Next
            NStatRDFlag = 0
            zonalmean_rd()
        End Try

        ' This Return keeps both the catch path and the normal paths out of label9000, which is
        ' reached only by GoTo.
        Return

label9000:
        '*** put all rd values to -999
        For monthIdx = 0 To 12
            rdi(monthIdx) = -999.0
        Next
        NStatRDFlag = 0
        zonalmean_rd()

    End Sub    ' RDInterPolGeo 

End Module    ' Interpolation 
